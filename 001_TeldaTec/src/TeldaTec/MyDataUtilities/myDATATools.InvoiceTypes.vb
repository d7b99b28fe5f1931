' Builds a new dictionary of invoice types on each call. It first runs initCustomer, then passes
' each of eight fixed codes through _InvoiceType and _InvoiceType_description, together with the
' English flag, to addDictionaryEntry.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Json
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography.X509Certificates
Imports TeldaTec.DigitalTaxIntegration.Business_Entities
Imports System.Windows.Forms
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports TeldaTec.DigitalTaxIntegration.Business_Entities.myDataEntities

Imports TeldaTec.customerinfo

Imports System.Threading.Thread

Imports System.Data.SqlClient
Imports System.Web

Namespace TeldaTec.MyDataUtilities
    Partial Public Class myDATATools
#Region "Retrieve master data"
        Public Function getInvoiceType(Optional English As Boolean = False) As Dictionary(Of String, Object) Implements ImyDATATools.getInvoiceType
            ' initCustomer runs before any lookup, so every _InvoiceType and
            ' _InvoiceType_description call below comes after it.
            initCustomer()

            ' A new dictionary is created per call, so separate callers never share one instance.
            Dim W As New Dictionary(Of String, Object)
            ' The eight codes go in a fixed order: 11.1 to 11.5, then 5.1, 5.2 and 8.2. How each
            ' entry is keyed and stored is decided by addDictionaryEntry.
            addDictionaryEntry(W, _InvoiceType("11.1"), _InvoiceType_description("11.1"), English)
            addDictionaryEntry(W, _InvoiceType("11.2"), _InvoiceType_description("11.2"), English)
            addDictionaryEntry(W, _InvoiceType("11.3"), _InvoiceType_description("11.3"), English)
            addDictionaryEntry(W, _InvoiceType("11.4"), _InvoiceType_description("11.4"), English)
            addDictionaryEntry(W, _InvoiceType("11.5"), _InvoiceType_description("11.5"), English)
            addDictionaryEntry(W, _InvoiceType("5.1"), _InvoiceType_description("5.1"), English)
            addDictionaryEntry(W, _InvoiceType("5.2"), _InvoiceType_description("5.2"), English)
            addDictionaryEntry(W, _InvoiceType("8.2"), _InvoiceType_description("8.2"), English)

            ' If English is omitted, False is passed for every entry.
            Return W
        End Function

#End Region

    End Class

End Namespace
