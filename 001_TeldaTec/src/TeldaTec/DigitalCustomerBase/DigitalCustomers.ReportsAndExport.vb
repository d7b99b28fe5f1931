' Builds report tables and a validation export for the customer, with one report gateway supplying
' both the file-writing service and the error text. The export joins a version header, the billing
' line count, the serialised billing data and the customer XML, and writes the file only when the
' gateway's error text is blank.
Option Strict Off
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports TeldaTec.ds_customers
Imports System.Xml
Imports System.Xml.XPath
Imports System.Web.Script.Serialization
Imports Singletons
Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers

    ''' <summary>
    ''' The attribute makes the debugger show the gateway's members in place of the field itself.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
    Private _dataSource As New ReportGateway

#Region "Queries, reports, updates"
    Public Function GetCustomerUpdateHistory() As DataTable
        Return BuildUpdateHistoryTable()
    End Function
    Public Function GetCancelCustomerHistory() As DataTable
        Return BuildCancelHistoryTable()
    End Function
    Public Function GetCorrelations() As DataTable
        Return BuildCorrelationTable()
    End Function

#End Region

#Region "General"
    Public Function ExportDataForValidation() As String
        Dim fS As DataQueryService = _dataSource.CreateEntry()
        Dim sOut As String = ""

        sOut = sOut & "Manifest=" & Globals.ICISversion & gCRLF & gCRLF
        sOut = sOut & "Billing data lines=" & Me.noOfBillingDataElements & gCRLF & gCRLF
        sOut = sOut & Me.SerialiseBillingData & gCRLF & gCRLF

        sOut = sOut & "Manifest=billing_data" & gCRLF & gCRLF
        ' The XML declaration is put before CustomerXMLdata so the block reads as a windows-1253
        ' document.
        sOut = sOut & "<?xml version='1.0' encoding='windows-1253'?>" & Me.CustomerXMLdata & gCRLF & gCRLF

        ' Because of Trim, error text made only of spaces counts as no error, so the file is still
        ' written.
        If Trim(Me.GetErrorMessage) <> "" Then
            Return "Παρουσιάστηκαν σφάλματα στη δημιουργία αρχείων." & gCRLF & gCRLF & Me.GetErrorMessage
        Else
            ' Whatever string the write call returns goes straight back to the caller.
            Return fS.xAddLineCRLFtoFile(tempPath, "validation_file.txt", sOut, False)
        End If
    End Function

    Public Function GetErrorMessage() As String
        Return (_dataSource.GetMetaValue())
    End Function
#End Region

End Class
End Namespace
