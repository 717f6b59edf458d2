Namespace Web.Util4BillPrint
''' <summary>
''' Reads a bill and a store's print settings for the bill formats.
''' </summary>
Public Class BillPrintHelper
    ''' <summary>
    ''' Both bill queries end with this, so the header and the items select the same bill; the
    ''' leading space lets it follow the table name, and each @ name must be a key of the ParamTable
    ''' passed in.
    ''' </summary>
    Private Const BillCondition As String = " WHERE BillDate = @BDate AND BillSeries = @BSeries AND BillNumber = @BNumber AND StoreCode = @SCode"

    ''' <summary>
    ''' The header of the bill of ParamTable's BDate, BSeries, BNumber and SCode, as
    ''' &lt;BillInfo&gt;&lt;BillHeader .../&gt;&lt;/BillInfo&gt;, amounts to Decimals places.
    ''' </summary>
    Public Shared Function GetBillCopyHeader4Print(ByVal Con As System.Data.Common.DbConnection, ByVal ParamTable As Hashtable, ByVal Decimals As Integer) As String
        ' Every SaleInfo row that matches becomes one BillHeader element; SELECT * reads all
        ' columns, but only the ten listed are copied.
        Return GetBill4Print(Con, ParamTable, Decimals, "SELECT * FROM SaleInfo" & BillCondition, "BillHeader", _
            "BillTime", "CustomerCode", "CustomerName", "DoctorName", "Age", "Gender", "TotalVAT", "GrossAmount", "DiscountAmount", "BillAmount")
    End Function

    ''' <summary>
    ''' The items of the same bill in SNo order, as &lt;BillInfo&gt;&lt;Product .../&gt;...&lt;/BillInfo&gt;.
    ''' </summary>
    Public Shared Function GetBillCopyDetail4Print(ByVal Con As System.Data.Common.DbConnection, ByVal ParamTable As Hashtable, ByVal Decimals As Integer) As String
        ' ORDER BY SNo fixes the order of the Product elements, since GetBill4Print appends one
        ' element per row in reader order.
        Return GetBill4Print(Con, ParamTable, Decimals, "SELECT * FROM SaleDetail" & BillCondition & " ORDER BY SNo", "Product", _
            "SNo", "ProductCode", "ProductName", "ManufacturerCode", "ScheduleCode", "BatchDescription", "ExpiryDate", "MRP", "Price", "Quantity", "Amount")
    End Function

    ' One element a row that Query picks, with the named columns as attributes: a date as
    ' dd/MM/yyyy, an amount to Decimals places, and "" for an empty column.
    Private Shared Function GetBill4Print(ByVal Con As System.Data.Common.DbConnection, ByVal ParamTable As Hashtable, ByVal Decimals As Integer, ByVal Query As String, ByVal ElementName As String, ByVal ParamArray Columns() As String) As String
        Dim Cmd As System.Data.Common.DbCommand = Con.CreateCommand()
        Cmd.CommandText = Query
        ' Every key becomes a parameter of the same name, extra keys included; a placeholder whose
        ' key is missing has no value bound to it.
        For Each Key As String In ParamTable.Keys
            AddParameter(Cmd, Key, ParamTable(Key))
        Next

        Dim Doc As New XmlDocument()
        ' The root is added before reading so that DocumentElement exists for each row; a query
        ' that matches no row still returns an empty BillInfo element.
        Doc.AppendChild(Doc.CreateElement("BillInfo"))
        Using Reader As System.Data.Common.DbDataReader = Cmd.ExecuteReader()
            While Reader.Read()
                Dim Element As XmlElement = Doc.DocumentElement.AppendChild(Doc.CreateElement(ElementName))
                For Each Column As String In Columns
                    Dim Value As Object = Reader(Column)
                    ' A NULL column arrives as DBNull, which is neither Date nor Decimal, and its
                    ' ToString gives "", so it becomes an empty attribute; other types, such as
                    ' Integer, pass through ToString unchanged.
                    If TypeOf Value Is Date Then
                        Value = Help.Helper.DateFormat(Value)
                    ElseIf TypeOf Value Is Decimal Then
                        ' With Decimals 2, 150 becomes "150.00" and 234.654 becomes "234.65"; the
                        ' invariant culture keeps the point as the separator whatever culture the
                        ' server runs in.
                        Value = CDec(Value).ToString("F" & Decimals, Globalization.CultureInfo.InvariantCulture)
                    End If
                    Element.SetAttribute(Column, Value.ToString())
                Next
            End While
        End Using
        Return Doc.OuterXml
    End Function

    ''' <summary>Lines fed after the bill; 0 when the store has none set.</summary>
    Public Shared Function GetForwardFeedLen(ByVal Con As System.Data.Common.DbConnection, ByVal StoreCode As Integer) As Integer
        ' Val reads the number at the start of the text and ignores the rest, so an unset key ("")
        ' gives 0 and "4 lines" gives 4; its Double result is converted to Integer.
        Return Val(GetOption4Store(StoreCode, "ForwardFeedLen", Con))
    End Function

    ''' <summary>
    ''' Each of these getters runs its own query on Con, which must already be open; only the key
    ''' name differs.
    ''' </summary>
    Public Shared Function GetBillHeaderMessage1(ByVal StoreCode As Integer, ByVal Con As System.Data.Common.DbConnection) As String
        Return GetOption4Store(StoreCode, "BillHeaderMessage1", Con)
    End Function

    Public Shared Function GetBillHeaderMessage2(ByVal StoreCode As Integer, ByVal Con As System.Data.Common.DbConnection) As String
        Return GetOption4Store(StoreCode, "BillHeaderMessage2", Con)
    End Function

    Public Shared Function GetBillHeaderMessage3(ByVal StoreCode As Integer, ByVal Con As System.Data.Common.DbConnection) As String
        Return GetOption4Store(StoreCode, "BillHeaderMessage3", Con)
    End Function

    Public Shared Function GetBillItemHeader(ByVal StoreCode As Integer, ByVal Con As System.Data.Common.DbConnection) As String
        Return GetOption4Store(StoreCode, "BillItemHeader", Con)
    End Function

    Public Shared Function GetBillItemFooter(ByVal StoreCode As Integer, ByVal Con As System.Data.Common.DbConnection) As String
        Return GetOption4Store(StoreCode, "BillItemFooter", Con)
    End Function

    Public Shared Function GetBillFooterMessage1(ByVal StoreCode As Integer, ByVal Con As System.Data.Common.DbConnection) As String
        Return GetOption4Store(StoreCode, "BillFooterMessage1", Con)
    End Function

    Public Shared Function GetBillFooterMessage2(ByVal StoreCode As Integer, ByVal Con As System.Data.Common.DbConnection) As String
        Return GetOption4Store(StoreCode, "BillFooterMessage2", Con)
    End Function

    Public Shared Function GetBillFooterMessage3(ByVal StoreCode As Integer, ByVal Con As System.Data.Common.DbConnection) As String
        Return GetOption4Store(StoreCode, "BillFooterMessage3", Con)
    End Function

    Public Shared Function GetSignatureText(ByVal StoreCode As Integer, ByVal Con As System.Data.Common.DbConnection) As String
        Return GetOption4Store(StoreCode, "SignatureText", Con)
    End Function

    ''' <summary>"1" centres the signature, "2" aligns it right.</summary>
    Public Shared Function GetSignatureAlignment(ByVal StoreCode As Integer, ByVal Con As System.Data.Common.DbConnection) As String
        ' The stored text is returned as is; "" when unset, and any other value, are left to the
        ' caller.
        Return GetOption4Store(StoreCode, "SignatureAlignment", Con)
    End Function

    ' The store's print setting of that name in Option4Store, "" when it has none.
    Private Shared Function GetOption4Store(ByVal StoreCode As Integer, ByVal ParameterKey As String, ByVal Con As System.Data.Common.DbConnection) As String
        ' Con is used as given and is neither opened nor closed, so the caller owns it.
        Dim Cmd As System.Data.Common.DbCommand = Con.CreateCommand()
        Cmd.CommandText = "SELECT ParameterValue FROM Option4Store WHERE StoreCode = @StoreCode AND ParameterKey = @ParameterKey"
        AddParameter(Cmd, "StoreCode", StoreCode)
        AddParameter(Cmd, "ParameterKey", ParameterKey)
        Dim Value As Object = Cmd.ExecuteScalar()
        ' ExecuteScalar gives Nothing when the store has no row for the key, and DBNull when
        ' ParameterValue is NULL, which ToString turns into ""; both read as unset.
        Return If(Value Is Nothing, "", Value.ToString())
    End Function

    ''' <summary>
    ''' Name is the placeholder without its @; no DbType is set, so the provider infers the type
    ''' from Value.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal Cmd As System.Data.Common.DbCommand, ByVal Name As String, ByVal Value As Object)
        Dim Param As System.Data.Common.DbParameter = Cmd.CreateParameter()
        Param.ParameterName = Name
        Param.Value = Value
        Cmd.Parameters.Add(Param)
    End Sub
End Class
End Namespace
