' Declares three value-type records nested in the partial class, grouping amounts, issuer details
' and terminal identifiers for point-of-sale transactions, deferred ones and their completion.
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization

Imports System.Web
Imports System.Web.UI

Imports System.Security.Cryptography

Imports System.Windows.Forms

Namespace TeldaTec.Providers
Partial Public Class ProvValnelix

    ''' <summary>
    ''' Being a Structure, each assignment or pass by value copies every field, so edits to a copy
    ''' never reach the original.
    ''' </summary>
    Structure posTransaction
        Public amount As Double
        Public netValue As Double
        Public vatAmount As Double
        Public grossValue As Double

        Public issuerVatNumber As String
        Public series As String
        Public invoiceType As String
        Public issuerBranch As Integer

        Public terminalId As String
        ''' <summary>
        ''' Nullable, so the protocol can stay unset as Nothing, whereas issuerBranch defaults to
        ''' zero.
        ''' </summary>
        Public posProtocol As Integer?
    End Structure

    Structure posDeferredTransaction
        Public amount As Double
        Public mark As String
        Public terminalId As String
        Public posProtocol As Integer?
    End Structure

    Structure posDeferredTransactionComplete
        Public invoiceID As String
        Public amount As Double
        Public terminalId As String
        Public signature As String
        Public signingAuthor As String
        Public transactionId As String
    End Structure

End Class
End Namespace
