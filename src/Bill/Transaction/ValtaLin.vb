' Writes one sale or return bill as a fixed-width text file, centred on a 78-column page and named
' after the bill's series and number. The caller sets the IBillPrint properties and then calls
' CreatePrint. CreatePrint opens a connection and reads the bill header and product lines as XML
' through BillPrintHelper. It also reads store details through a stored procedure, then writes the
' header, item table, totals, notes and footer in that order. Text lines configured per store are
' printed only when they are non-empty. The file and the connection are closed whether the print
' succeeds or fails.
Imports System.Xml
Imports System.Text
Imports System.IO

Imports Fennoren.Shopaid.Data4Sql
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Web.Help
Imports Fennoren.Web.Help.Helper
Imports Fennoren.Web.Util4BillPrint
Namespace Bill.Transaction
Public Class ValtaLin
    Implements IBillPrint

    ''' <summary>
    ''' Store, date, series and number together pick the bill: they fill the parameter table for the
    ''' XML helpers and the SaleInfo filter, and store code also keys every per-store text lookup.
    ''' </summary>
    Private Print_StoreCode As Integer
    Private Print_TerminalNumber As Integer
    Private Print_TransactionDate As Date
    Private Print_TransactionNumber As Integer
    Private Print_TransactionSeries As String
    Private Print_Type As String
    Private Print_FilePath As String
    Private Print_Mode As String

    Private PrintResult As String = "1"

    Private Con As System.Data.Common.DbConnection
    Private ParentFolderName As String
    Private ParamTable As Hashtable
    ''' <summary>
    ''' Number of blank lines added after the last footer line; it is read from the store settings
    ''' while the connection is open but written only at the very end.
    ''' </summary>
    Private ForwardFeedLen As Integer
    Private ReverseFeedLen As Integer
    Private BottomLines, TopLines, NoofLines As Integer
    Private OPMS As Option4Store
    Private OPM As OptionParameter

    ''' <summary>
    ''' Returns a string rather than raising: "1" when the whole file was written, otherwise the
    ''' message of the exception that stopped it, in which case the file holds only the part written
    ''' before the failure.
    ''' </summary>
    Public Function CreatePrint() As Object Implements Shopaid.Interfaces.IBillPrint.CreatePrint

        Dim Con As System.Data.Common.DbConnection
        Dim Location As String

        Dim BillNo As String
        Dim TextLine As String
        Dim ColumnHeader As String
        Dim expire As String = ""
        Dim temp() As String
        Dim sw As StreamWriter
        Dim fs As FileStream
        Dim fileName As String

        Dim xDoc As XmlDocument
        Dim BillHeaderXml, BillDetailsXml As String
        Dim BillDetailsXmlDoc As XmlDocument
        Dim DocMasterNode As XmlNode
        Dim BillDetailNodeList As XmlNodeList
        Dim BillDetailNode As XmlNode
        Dim ParamTable As Hashtable
        Dim PageWidth As Integer
        Dim OPM As OptionParameter
        Dim i As Integer
        Dim SaleDetailsInfo As SaleInfo
        Dim LineBuilder1 As StringBuilder
        Dim Result As String
        Dim StoreDetailsXmlDoc As XmlDocument
        Dim SNode As XmlNode
        Dim PrintResult As String = "1"

        TextLine = ""
        ' Centred lines are padded to half the width plus half the text length; a 20-character
        ' line gives 39 + 10 = 49, leaving 29 leading spaces, and since the halves are Doubles a
        ' 21-character line gives 49.5, which rounds to 50.
        PageWidth = 78
        Location = ""


        Try
            Location = "FilePath"
            ' CreateDirectory also builds any missing parent folders, so a new store path needs no
            ' setup before the first print.
            If Not Directory.Exists(Print_FilePath) Then
                Directory.CreateDirectory(Print_FilePath)
            End If

            ParamTable = New Hashtable

            Location = "Connection"
            ' This one connection is used by every helper and data object below until Finally
            ' closes it.
            Con = GetConnection()
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If

            ParamTable = New Hashtable
            ' The same four keys drive both the header and the detail query, so the two XML
            ' documents describe the same transaction.
            ParamTable.Add("BDate", Print_TransactionDate)
            ParamTable.Add("BSeries", Print_TransactionSeries)
            ParamTable.Add("BNumber", Print_TransactionNumber)
            ParamTable.Add("SCode", Print_StoreCode)

            Location = "Header"
            BillHeaderXml = BillPrintHelper.GetBillCopyHeader4Print(Con, ParamTable, 2)

            ' SaleInfo is loaded only to read TransID: a value of 2 replaces the title with "Sales
            ' Return" in the Type field itself, so the new title stays on this object for later
            ' calls.
            SaleDetailsInfo = New SaleInfo("BillDate='" & Print_TransactionDate & "' And " & _
                                          "BillSeries='" & Print_TransactionSeries & "' And " & _
                                          "BillNumber=" & Print_TransactionNumber, Con)

            If SaleDetailsInfo.TransID = 2 Then
                Print_Type = "Sales Return"
            End If


            Location = "Detail"
            BillDetailsXml = BillPrintHelper.GetBillCopyDetail4Print(Con, ParamTable, 2)
            xDoc = New XmlDocument()
            xDoc.LoadXml(BillHeaderXml)

            BillDetailsXmlDoc = New XmlDocument()
            BillDetailsXmlDoc.LoadXml(BillDetailsXml)

            Location = "BillNo"

            ' Series and number are trimmed and joined, so series "AB" with number 42 gives
            ' "AB42", used both as the printed invoice number and as the file name.
            BillNo = Trim(Print_TransactionSeries) & Trim(Print_TransactionNumber)
            ' Every header value printed later comes from attributes of this one node; a missing
            ' attribute makes .Value fail and the exception ends the print.
            DocMasterNode = xDoc.DocumentElement.SelectSingleNode("//BillInfo/BillHeader")
            BillDetailNodeList = BillDetailsXmlDoc.DocumentElement.SelectNodes("//BillInfo/Product")

            Location = "FileName"
            fileName = Print_FilePath & "\" & BillNo & ".txt"
            ' FileMode.Create replaces an earlier file for the same bill, so printing again yields
            ' a fresh copy instead of appending.
            fs = New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.Write)
            sw = New StreamWriter(fs)

            '--------------------------------------------------------------
            '                   Header Part Start here
            '--------------------------------------------------------------
            TextLine = Chr(27) + "G" + "VALTALIN - PHARMACY"
            ' The two title lines are bracketed by escape sequences written as raw characters into
            ' the file, and those control characters count in the length used for centring.
            sw.WriteLine(TextLine.PadLeft((PageWidth / 2) + (TextLine.Length / 2)))

            TextLine = "A UNIT OF VALTALIN INDIA PVT LTD" + Chr(27) + ("H")
            sw.WriteLine(TextLine.PadLeft((PageWidth / 2) + (TextLine.Length / 2)))

            ForwardFeedLen = BillPrintHelper.GetForwardFeedLen(Con, Print_StoreCode)

            TextLine = BillPrintHelper.GetBillHeaderMessage1(Print_StoreCode, Con)
            If TextLine <> "" Then
                sw.WriteLine(TextLine.PadLeft((PageWidth / 2) + (TextLine.Length / 2)))
            End If

            ' On success the stored procedure returns XML text; a result without the StoreDetails
            ' element is rethrown with the procedure name appended, so SNode is set whenever
            ' execution gets past this block.
            Result = GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", Print_StoreCode)
            If Result.Contains("<StoreDetails>") Then
                StoreDetailsXmlDoc = New XmlDocument()
                StoreDetailsXmlDoc.LoadXml(Result)
                SNode = StoreDetailsXmlDoc.DocumentElement.SelectSingleNode("//StoreDetails/Store")
            Else
                Throw New ApplicationException(Result & " - ssp_GetStoreDetails4PrintOut")
            End If

            LineBuilder1 = New StringBuilder()
            ' The line is built only from the non-empty licence numbers, then centred and cut to
            ' 78 characters with Left so a long pair cannot wrap.
            If SNode.Attributes("DLNumber").Value <> "" Then
                LineBuilder1.Append("DLNo: " & SNode.Attributes("DLNumber").Value)
            End If
            If SNode.Attributes("TINNumber").Value <> "" Then
                LineBuilder1.Append(", TIN No: " & SNode.Attributes("TINNumber").Value)
            End If
            sw.WriteLine(Left(LineBuilder1.ToString().PadLeft(PageWidth / 2 + (LineBuilder1.ToString.Length / 2)), PageWidth))

            If SNode.Attributes("LandLine").Value <> "" Then
                ' The label is right-aligned within the first 39 columns, so the phone number
                ' itself starts at the centre of the line.
                sw.WriteLine(" Phone No : ".PadLeft(PageWidth / 2) & SNode.Attributes("LandLine").Value)
            End If

            TextLine = BillPrintHelper.GetBillHeaderMessage2(Print_StoreCode, Con)
            If TextLine <> "" Then
                sw.WriteLine(TextLine.PadLeft((PageWidth / 2) + (TextLine.Length / 2)))
            End If

            TextLine = BillPrintHelper.GetBillHeaderMessage3(Print_StoreCode, Con)
            If TextLine <> "" Then
                sw.WriteLine(TextLine.PadLeft((PageWidth / 2) + (TextLine.Length / 2)))
            End If

            '-------------------------------------------------------------------------
            '      Bill Type
            '-------------------------------------------------------------------------
            sw.WriteLine(Print_Type.PadLeft((PageWidth / 2) + (Print_Type.Length / 2)))

            ' The invoice field is padded to the number's length plus 14, leaving one space after
            ' the 13-character label and the number; the store name is cut to 15 characters inside
            ' a 26-wide field.
            sw.WriteLine(("Tax Inv No : " & BillNo).PadRight(BillNo.Length + 14) & _
                         ("Store ID : " & Left(SNode.Attributes("StoreName").Value, 15)).PadRight(26) & _
                         ("Date : " & Helper.DateFormat(Print_TransactionDate).PadRight(15) & ("Time : " & DocMasterNode.Attributes("BillTime").Value)).PadRight(15))

            ' Customer and doctor names are cut to 23 and 18 characters so their fields keep to 30
            ' and 28 columns.
            sw.WriteLine(("Name : " & Left(DocMasterNode.Attributes("CustomerName").Value, 23)).PadRight(30) & _
                         (" Doctor Name : " & Left(DocMasterNode.Attributes("DoctorName").Value, 18)).PadRight(28) & _
                         ("Cust ID : ".PadLeft(16) & DocMasterNode.Attributes("CustomerCode").Value).PadLeft(DocMasterNode.Attributes("CustomerCode").Value.Length))

            sw.WriteLine(("Age  : " & DocMasterNode.Attributes("Age").Value.PadRight(23) & " Gender : " & DocMasterNode.Attributes("Gender").Value.PadRight(25)))

            sw.WriteLine()
            OPM = New Shopaid.Data4Sql.OptionParameter("ParameterKey = 'UseTaxSymbol'", Con)


            ParamTable = New Hashtable
            sw.WriteLine("-------------------------------------------------------------------------------")
            ' ColumnHeader starts as Nothing, which VB concatenation treats as empty. The widths
            ' match the row fields below: 4+20+5+5+4+8+6+8+8+4+7 = 79 characters, the length of
            ' the dashed rules.
            ColumnHeader = ColumnHeader & ("SNo ")
            ColumnHeader = ColumnHeader & ("Product").PadRight(19) & " "
            ColumnHeader = ColumnHeader & ("SLoc").PadRight(4) & " "
            ColumnHeader = ColumnHeader & ("Mfr").PadRight(4) & " "
            ColumnHeader = ColumnHeader & ("Sch").PadRight(3) & " "
            ColumnHeader = ColumnHeader & ("Batch").PadRight(7) & " "
            ColumnHeader = ColumnHeader & ("Exp").PadRight(6) & ""
            ColumnHeader = ColumnHeader & ("MRP").PadLeft(7) & " "
            ColumnHeader = ColumnHeader & ("Rate").PadLeft(7) & " "
            ColumnHeader = ColumnHeader & ("Qty").PadLeft(3) & " "
            ColumnHeader = ColumnHeader & ("Amount").PadLeft(7)
            sw.WriteLine(ColumnHeader)
            sw.WriteLine("-------------------------------------------------------------------------------")

            sw.WriteLine()
            ' Optional per-store text printed under the column heading, followed by a blank line.
            TextLine = BillPrintHelper.GetBillItemHeader(Print_StoreCode, Con)
            If TextLine <> "" Then
                sw.WriteLine(TextLine)
                sw.WriteLine("")
            End If


            LineBuilder1 = New StringBuilder()

            For Each BillDetailNode In BillDetailNodeList

                ' Reset for each row so a product without an expiry date prints a blank column
                ' instead of the previous product's value.
                expire = ""
                If BillDetailNode.Attributes("ExpiryDate").Value <> "" Then
                    expire = BillDetailNode.Attributes("ExpiryDate").Value
                    ' Expiry text is taken as three slash-separated parts, keeping the middle part
                    ' and the last two characters of the third, so "dd/mm/yyyy" prints as "mm/yy";
                    ' fewer than three parts raises an exception that ends the whole print.
                    temp = expire.Split("/")
                    expire = (temp(1) & "/" & Right(temp(2), 2))
                End If

                LineBuilder1.Append(BillDetailNode.Attributes("SNo").Value.PadRight(3) & " ")
                ' Left after PadRight both fills and truncates, fixing the name at exactly 19
                ' characters; SNo, schedule, MRP, rate, quantity and amount are only padded, so
                ' longer values push later columns to the right.
                LineBuilder1.Append(Left(BillDetailNode.Attributes("ProductName").Value.PadRight(19), 19) & " ")

                ' The sub-location comes from a separate lookup for each product; any failure
                ' there prints four blanks and lets the bill continue instead of reaching the
                ' outer Catch.
                Try
                    Dim ProductInfo As Shopaid.Data4Sql.Product4Store = New Shopaid.Data4Sql.Product4Store("StoreCode=" & Print_StoreCode & " and ProductCode=" & BillDetailNode.Attributes("ProductCode").Value, Con)
                    LineBuilder1.Append(Left(ProductInfo.SubLocation.PadRight(4), 4) & " ")
                Catch ex As Exception
                    LineBuilder1.Append(Left("".PadRight(4), 4) & " ")
                End Try
                LineBuilder1.Append(Left(BillDetailNode.Attributes("ManufacturerCode").Value.PadRight(4), 4) & " ")
                LineBuilder1.Append(BillDetailNode.Attributes("ScheduleCode").Value.PadRight(3) & " ")
                LineBuilder1.Append(Left(BillDetailNode.Attributes("BatchDescription").Value.PadRight(7), 7) & " ")
                LineBuilder1.Append(expire.PadRight(5) & " ")
                LineBuilder1.Append(BillDetailNode.Attributes("MRP").Value.PadLeft(7) & " ")
                LineBuilder1.Append(BillDetailNode.Attributes("Price").Value.PadLeft(7) & " ")
                LineBuilder1.Append(BillDetailNode.Attributes("Quantity").Value.PadLeft(3) & " ")
                LineBuilder1.Append(BillDetailNode.Attributes("Amount").Value.PadLeft(7))
                sw.WriteLine(LineBuilder1.ToString())
                ' Clearing the builder lets one StringBuilder serve every row without carrying
                ' text into the next line.
                LineBuilder1.Remove(0, LineBuilder1.Length)
            Next

            TextLine = BillPrintHelper.GetBillItemFooter(Print_StoreCode, Con)
            If TextLine <> "" Then

                sw.WriteLine(TextLine)
            End If


            sw.WriteLine("-------------------------------------------------------------------------------")
            sw.WriteLine()
            ' The totals are right-justified to 79 columns: 58 + 12 for the label + 9 for the
            ' amount; the discount label padded to 70 plus its 9-wide amount ends in the same
            ' column.
            sw.WriteLine(("VAT : " & DocMasterNode.Attributes("TotalVAT").Value).PadRight(58) & "Gross Amt : " & DocMasterNode.Attributes("GrossAmount").Value.PadLeft(9))
            sw.WriteLine("Disc. Amt : ".PadLeft(70) & DocMasterNode.Attributes("DiscountAmount").Value.PadLeft(9))
            sw.WriteLine(("Authorized Signature").PadRight(58) & "Net Amt   : " & DocMasterNode.Attributes("BillAmount").Value.PadLeft(9))

            TextLine = BillPrintHelper.GetSignatureText(Print_StoreCode, Con)

            If TextLine <> "" Then
                ' An alignment code of "1" centres the text, "2" right-aligns it to 78 columns,
                ' and any other value leaves it at the left margin.
                Dim SignatureAlignment As String = BillPrintHelper.GetSignatureAlignment(Print_StoreCode, Con)
                If SignatureAlignment = "1" Then
                    sw.WriteLine(TextLine.Trim().PadLeft((PageWidth / 2) + (TextLine.Length / 2)))
                ElseIf SignatureAlignment = "2" Then
                    sw.WriteLine(TextLine.Trim().PadLeft(PageWidth))
                Else
                    sw.WriteLine(TextLine.Trim())
                End If
            End If

            sw.WriteLine()

            sw.WriteLine("NOTE: Exchange NOT accepted after 72hrs of purrchase")
            sw.WriteLine("      Bill Compulsory for exchange")
            sw.WriteLine("      Refrigerated Items not returnable")
            sw.WriteLine("      Discount as per conditions framed from time to time")

            TextLine = BillPrintHelper.GetBillFooterMessage1(Print_StoreCode, Con)
            If TextLine <> "" Then

                sw.WriteLine(TextLine.Trim().PadLeft((PageWidth / 2) + (TextLine.Length / 2)))
            End If

            TextLine = BillPrintHelper.GetBillFooterMessage2(Print_StoreCode, Con)
            If TextLine <> "" Then

                sw.WriteLine(TextLine.Trim().PadLeft((PageWidth / 2) + (TextLine.Length / 2)))
            End If

            TextLine = BillPrintHelper.GetBillFooterMessage3(Print_StoreCode, Con)
            If TextLine <> "" Then
                sw.WriteLine(TextLine.Trim().PadLeft((PageWidth / 2) + (TextLine.Length / 2)))
            End If

            ' Feed lines are written as raw CRLF pairs after the footer; a length of 3 ends the
            ' file with three empty lines, and zero or a negative value adds nothing.
            If ForwardFeedLen > 0 Then
                Dim FF As String = ""
                For I = 1 To ForwardFeedLen
                    FF += vbCrLf
                Next
                sw.Write(FF)
            End If

        Catch ex As Exception
            ' Every failure ends here, whether a missing attribute, bad expiry text or a
            ' store-details error; the message becomes the return value instead of propagating to
            ' the caller.
            PrintResult = ex.Message
        Finally
            ' Every print, a failed one too, releases its file and its connection. Closing the writer
            ' flushes its buffered text before the stream is closed.
            If sw IsNot Nothing Then sw.Close()
            If fs IsNot Nothing Then fs.Close()
            If Con IsNot Nothing Then Con.Close()
        End Try

        Return PrintResult
    End Function

    ''' <summary>
    ''' Store code keys every per-store helper call as well as the product sub-location lookup.
    ''' </summary>
    Public Property StoreCode As Integer Implements Shopaid.Interfaces.IBillPrint.StoreCode
        Get
            Return Print_StoreCode
        End Get
        Set(ByVal value As Integer)
            Print_StoreCode = value
        End Set
    End Property

    Public Property TerminalNumber As Integer Implements Shopaid.Interfaces.IBillPrint.TerminalNumber
        Get
            Return Print_TerminalNumber
        End Get
        Set(ByVal value As Integer)
            Print_TerminalNumber = value
        End Set
    End Property

    Public Property TransactionDate As Date Implements Shopaid.Interfaces.IBillPrint.TransactionDate
        Get
            Return Print_TransactionDate
        End Get
        Set(ByVal value As Date)
            Print_TransactionDate = value
        End Set
    End Property

    Public Property TransactionNumber As Integer Implements Shopaid.Interfaces.IBillPrint.TransactionNumber
        Get
            Return Print_TransactionNumber
        End Get
        Set(ByVal value As Integer)
            Print_TransactionNumber = value
        End Set
    End Property

    Public Property TransactionSeries As String Implements Shopaid.Interfaces.IBillPrint.TransactionSeries
        Get
            Return Print_TransactionSeries
        End Get
        Set(ByVal value As String)
            Print_TransactionSeries = value
        End Set
    End Property

    ''' <summary>
    ''' Printed centred as the bill title; CreatePrint may replace it with "Sales Return".
    ''' </summary>
    Public Property Type As String Implements Shopaid.Interfaces.IBillPrint.Type
        Get
            Return Print_Type
        End Get
        Set(ByVal value As String)
            Print_Type = value
        End Set
    End Property

    ''' <summary>
    ''' Folder that receives the bill file; it is created if missing, and the file inside is named
    ''' from series and number.
    ''' </summary>
    Public Property FilePath As String Implements Shopaid.Interfaces.IBillPrint.FilePath
        Get
            Return Print_FilePath
        End Get
        Set(ByVal value As String)
            Print_FilePath = value
        End Set
    End Property

    Public Property Mode As String Implements Shopaid.Interfaces.IBillPrint.Mode
        Get
            Return Print_Mode
        End Get
        Set(ByVal value As String)
            Print_Mode = value
        End Set
    End Property
End Class
End Namespace
