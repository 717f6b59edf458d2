<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="Fennoren.WebForm1" %>
<!DOCTYPE html>
<html>
<head><title>Fennoren</title></head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
