Imports System.Data.SqlClient
Imports Fennoren.Web.Help.Helper
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Shopaid.Data4Sql
Imports Fennoren.Bill.Template

Public Class WebForm1
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim BT As IBillPrint

        ' The factory resolves the format by the name "ValtaLin". All the properties below must be
        ' set before CreatePrint.
        BT = Fennoren.BillFormatFactory.PlugFormat("ValtaLin")

        BT.StoreCode = 1
        BT.TerminalNumber = 1
        BT.TransactionDate = "2012-04-02"
        BT.TransactionNumber = 1
        BT.TransactionSeries = "SD"
        BT.FilePath = "D:\Projects\Web\Shared\eshopaid\shopaid\billpages\bills\Wonder\1"
        BT.Mode = ""
        BT.Type = "Bill"
        ' Result is "1" when the bill file was written, otherwise the error message.
        Dim Result As String = BT.CreatePrint()

        Dim I As Integer
        I = 1
    End Sub

End Class
