Namespace Shopaid.Interfaces
''' <summary>
''' A bill format: set every property, then CreatePrint writes the bill and returns "1", or the error
''' message.
''' </summary>
Public Interface IBillPrint
    Function CreatePrint() As Object
    Property StoreCode As Integer
    Property TerminalNumber As Integer
    Property TransactionDate As Date
    Property TransactionNumber As Integer
    Property TransactionSeries As String
    Property Type As String
    Property FilePath As String
    Property Mode As String
End Interface
End Namespace
