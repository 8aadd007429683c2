' Declares the contract a web-service client implements: settable connection options (auth phrase,
' URL, Since, HTTP timeout), Boolean-returning send, receive and PDF operations, and read-only
' Result, LastDocument and LastTS properties that callers can read but not set through this
' interface.
Option Explicit On
Friend Interface SOAPInterface 
    Property AuthPhrase() As String
    Property URL() As String
    Property Since() As String
    ReadOnly Property Result() As String
    Property HttpTimeout() As Integer
    ReadOnly Property LastDocument() As Boolean
    ReadOnly Property LastTS() As String
    ''' <summary>
    ''' ByRef parameters let an implementation replace the caller's string or dictionary, not just
    ''' read them.
    ''' </summary>
    Function SendInvoices(ByRef mBody As String, ByRef FileDic As System.Collections.Generic.Dictionary(Of String, String)) As Boolean
    Function SendRegisteredInvoices(ByRef InvoiceDic As System.Collections.Generic.Dictionary(Of String, String)) As Boolean
    Function SendRegisters(ByRef mBody As String, ByRef SAFType As String, ByRef Replace_Renamed As Boolean) As Boolean
    Function ReceiveInvoices(ByRef mBody As String, ByVal EAKFormat As String) As Boolean
    Function ReceiveSaleInvoices(ByRef mBody As String, ByVal EAKFormat As String) As Boolean
    Function ReceiveCostReports(ByRef mBody As String) As Boolean
    Function GetPDF(ByRef mBody As String, ByVal InvoiceID As String) As Boolean
End Interface
