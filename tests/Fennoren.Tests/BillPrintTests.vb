Imports System.IO
Imports Xunit

' Prints through BillFormatFactory and ValtaLin against the sample shop (stubs/SampleShop.sql).
Public Class BillPrintTests

    ' Sets the properties as Default.aspx.vb does, with FilePath in a new temporary folder, and
    ' returns CreatePrint's result and the bill file's text.
    Private Shared Function PrintBill(ByVal StoreCode As Integer, ByRef Text As String) As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim BT As Fennoren.Shopaid.Interfaces.IBillPrint = Fennoren.BillFormatFactory.PlugFormat("ValtaLin")
        BT.StoreCode = StoreCode
        BT.TerminalNumber = 1
        BT.TransactionDate = "2012-04-02"
        BT.TransactionNumber = 1
        BT.TransactionSeries = "SD"
        BT.FilePath = Path.Combine(Folder, "1")
        BT.Mode = ""
        BT.Type = "Bill"
        Dim Result As String = BT.CreatePrint()
        ' On Linux the bill is one file named "1\SD1.txt" beside FilePath.
        Dim FileName As String = Path.Combine(Folder, "1\SD1.txt")
        Text = If(Result = "1", File.ReadAllText(FileName), "")
        Directory.Delete(Folder, True)
        Return Result
    End Function

    ' Runs SQL with Value as @Value against the sample shop, to change a row for one test and put it
    ' back.
    Private Shared Sub Execute(ByVal Sql As String, ByVal Value As Object)
        Using Con As System.Data.Common.DbConnection = Fennoren.Web.Help.Helper.GetConnection()
            Con.Open()
            Dim Cmd As System.Data.Common.DbCommand = Con.CreateCommand()
            Cmd.CommandText = Sql
            Dim Param As System.Data.Common.DbParameter = Cmd.CreateParameter()
            Param.ParameterName = "Value"
            Param.Value = Value
            Cmd.Parameters.Add(Param)
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub PrintsBillSD1OfTheSampleShop()
        Dim Text As String = Nothing
        Assert.Equal("1", PrintBill(1, Text))
        Dim Lines As String() = Text.Split(ControlChars.Lf)
        Assert.Contains(Chr(27) & "GVALTALIN - PHARMACY", Text)
        Assert.Contains("DLNo: TN/CHN/20B/1234, TIN No: 33761234567", Text)
        Assert.Contains("Bill".PadLeft(41), Lines)
        ' Item 1 has an expiry and no Product4Store row; item 2 has a sub-location and no expiry.
        Assert.Contains("1   Paracetamol 500mg T      CIP  H   PC2231  08/14   15.00   15.00  10  150.00", Lines)
        Assert.Contains("2   Cotton Roll 50g     R3   JNJ      CR17            48.50   48.50   2   97.00", Lines)
        Assert.Contains("Net Amt   :    234.65", Text)
        Assert.EndsWith("Thank you. Get well soon." & ControlChars.Lf & vbCrLf & vbCrLf & vbCrLf, Text)
    End Sub

    ' PostgreSQL takes at most 100 connections, so prints that leave theirs open fail before the
    ' hundredth.
    <Fact>
    Public Sub PrintsAHundredBillsInARow()
        Dim Text As String = Nothing
        For I As Integer = 1 To 100
            Assert.Equal("1", PrintBill(1, Text))
        Next
    End Sub

    <Fact>
    Public Sub TransID2IsTitledSalesReturn()
        Execute("UPDATE SaleInfo SET TransID = @Value", 2)
        Try
            Dim Text As String = Nothing
            Assert.Equal("1", PrintBill(1, Text))
            Assert.Contains("Sales Return".PadLeft(45), Text.Split(ControlChars.Lf))
        Finally
            Execute("UPDATE SaleInfo SET TransID = @Value", 1)
        End Try
    End Sub

    <Fact>
    Public Sub StoreWithoutRowFailsOnStoreDetails()
        Dim Text As String = Nothing
        Assert.Contains("ssp_GetStoreDetails4PrintOut", PrintBill(2, Text))
    End Sub

    <Theory>
    <InlineData("1", 50)>
    <InlineData("2", 78)>
    <InlineData("0", 0)>
    Public Sub SignatureIsAligned(ByVal Alignment As String, ByVal Width As Integer)
        Execute("UPDATE Option4Store SET ParameterValue = @Value WHERE ParameterKey = 'SignatureAlignment'", Alignment)
        Try
            Dim Text As String = Nothing
            Assert.Equal("1", PrintBill(1, Text))
            Assert.Contains("For Valtalin Pharmacy".PadLeft(Width), Text.Split(ControlChars.Lf))
        Finally
            Execute("UPDATE Option4Store SET ParameterValue = @Value WHERE ParameterKey = 'SignatureAlignment'", "2")
        End Try
    End Sub
End Class
