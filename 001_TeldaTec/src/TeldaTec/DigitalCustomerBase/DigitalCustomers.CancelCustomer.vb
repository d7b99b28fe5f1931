' Cancels a customer's registration with ΑΑΔΕ as part of the DigitalCustomers partial class.
' CancelCustomer first checks the database connection, that the customer has Payees rows and that
' its details load, then refreshes the invoice previews. A customer with no active investor-type
' payee is cancelled with one single request. Otherwise each investor payee is cancelled either
' one at a time, collecting error lines, or in one batched request whose confirmed payees are then
' reset. Failures before cancellation return a Greek message, and any exception returns a fixed
' English one.
Imports System.ServiceModel.Syndication
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports TeldaTec.Proxy_MyDataService
Imports TeldaTec.Common
Imports TeldaTec.ExtensionMethods
Imports System.Data.SqlDbType
Imports System.Math
Imports TeldaTec.myDataBaseTools
Imports TeldaTec.Proxy_eABOS
Imports TeldaTec.ConfigHandler
Imports TeldaTec.webServiceHandler._09022022
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports MyDataSamples
Imports TeldaTec.Models.WooCommerce

Namespace TeldaTec.DigitalCustomerBase
    Partial Public Class DigitalCustomers

        Public Function CancelCustomer(ByVal CustomerID As Long, Optional ByVal GreekErrors As Boolean = False) As String
            Try
                Dim MySQL = Me.myConnection()
                ' myConnection signals failure with the sentinel text "connectError"; the same
                ' message is both logged and returned.
                If MySQL = "connectError" Then
                    logger("Error", Nothing, "Λάθος σύνδεσης με την βάση της Ε" & ChrW(913) & ChrW(915) & "Ο. Παρακαλώ ελέξτε την.")
                    Return "Λάθος σύνδεσης με την βάση της Ε" & ChrW(913) & ChrW(915) & "Ο. Παρακαλώ ελέξτε την."
                End If
                Dim GetCustomers As New GetCustomers
                ' Cancellation needs at least one Payees row for the customer, and a scalar result
                ' of 0 is treated as none.
                If SQLTools.ExecuteSQLScalar(Connection, "Select CustomerID FROM Payees WHERE CustomerID = " & CustomerID) = 0 Then
                    logger("Error", Nothing, "Αδύνατο να ακυρωθεί ο πελάτης γιατι δεν έχει σύνδεση με την ΑΑΔΕ")
                    Return "Αδύνατο να ακυρωθεί ο πελάτης γιατι δεν έχει σύνδεση με την ΑΑΔΕ"
                End If
                Dim objDigitalCustomer As CompanyDetails = GetCustomers.GetCustomerDetailsByCustomerID(CustomerID)
                If objDigitalCustomer.HasError Then
                    logger("Error", Nothing, objDigitalCustomer.ErrorMessage)
                    Return objDigitalCustomer.ErrorMessage
                End If
                Dim objDigitalCustomerFromDB As New CompanyDetails
                Dim SQLHelper As New SQLTools
                ' When the loaded details lack a VAT, a second load by the same ID supplies it;
                ' otherwise objDigitalCustomerFromDB stays a new, empty CompanyDetails.
                If objDigitalCustomer.VAT = "" Then
                    objDigitalCustomerFromDB = GetCustomers.GetCustomerDetailsByCustomerID(CustomerID)
                    objDigitalCustomer.VAT = objDigitalCustomerFromDB.VAT
                End If
                If objDigitalCustomer.VAT <> "" Then
                    Dim Customer As TeldaTec.DigitalCustomer.DigitalCustomer
                    Dim CustomerFromDB As TeldaTec.DigitalCustomer.DigitalCustomer
                    Customer = GetCustomers.CreateServiceCustomerClass(objDigitalCustomer)
                    CustomerFromDB = GetCustomers.CreateServiceCustomerClass(objDigitalCustomerFromDB)
                End If
                Dim RequestID As String = ""
                Dim MyPreviewTask As Task
                ' The preview task is built from GetPreviewInvoicesSQLString and handed to
                ' PreviewInvoices before any cancellation is sent.
                MyPreviewTask = Me.PreviewInvoicesTask(Me.GetPreviewInvoicesSQLString)
                Me.PreviewInvoices(MyPreviewTask)
                ' Picks the first non-deleted payee flagged as investor, IPO, ICO or European. A
                ' result of 0 takes the single-customer path, and any other ID takes the
                ' per-investor path.
                Select Case SQLHelper.ExecuteSQLScalar(Connection, "SELECT TOP 1 ID FROM Payees WHERE CustomerID = " & CustomerID & " and deleted =0 AND (isInvestor = 1 OR isIPO = 1 OR isICO = 1 OR isEuropean = 1)")
                    Case = 0
                        ' The request ID is kept but not returned, so this path always gives an
                        ' empty string.
                        RequestID = SendCancelMultipleCustomerSingle(objDigitalCustomer.AFM, objDigitalCustomer.BranchCode, CustomerID, GreekErrors)
                        Return ""
                    Case Else
                        ' Solo traders that have investor payees are refused before any request is
                        ' built.
                        If IsSoloTrader(CustomerID) Then
                            Return "Αδύνατο να ανκληθεί ο πελάτης γιατί είναι ατομική επιχεήρηση."
                        End If
                        Dim ErrorsList As New ArrayList
                        Dim objCancelCandidates As New GetCustomers
                        Dim SuccessList As New ArrayList
                        objCancelCandidates.CustomerID = CustomerID
                        Dim InvestorList As ArrayList = objCancelCandidates.GetCustomerInvestors()
                        Dim BuildRequest As String = ""
                        For i As Integer = 0 To InvestorList.Count() - 1
                            If GreekErrors Then
                                ' With GreekErrors each investor payee is sent on its own, and
                                ' only failures of payees not already marked cancelled add a line
                                ' to ErrorsList.
                                If Not SendCancelDigitalCustomers(GetPayeeVAT(InvestorList(i)), GetPayeeBranch(InvestorList(i)), comUserName, comSubscriptionKey, CustomerID:=CustomerID.ToString, GreekErrors:=GreekErrors) Then
                                    If GetPayeeCancelled(InvestorList(i)) = False Then
                                        ' When the payee's stored Error text contains code
                                        ' 0x8C6D0026, the payee is reset (Rejected cleared;
                                        ' category, type and investor codes set to d04, d05 and
                                        ' d08) and reported as fixed rather than as an unknown
                                        ' failure.
                                        If InStr(SQLHelper.ExecuteSQLScalar(Connection, "SELECT Error from Payees WHERE ID = " & CLng(InvestorList(i))), "0x8C6D0026") Then
                                            SQLHelper.UpdateSQLValuesByID(Connection, tblPayees, InvestorList(i), "", "Rejected")
                                            SQLHelper.UpdateSQLValuesByID(Connection, tblPayees, InvestorList(i), "d04", "EnKindBenefitCategory")
                                            SQLHelper.UpdateSQLValuesByID(Connection, tblPayees, InvestorList(i), "d05", "EnKindBenefitType")
                                            SQLHelper.UpdateSQLValuesByID(Connection, tblPayees, InvestorList(i), "d08", "InvestorType")
                                            ErrorsList.Add("Payee: " & InvestorList(i) & ", Κωδικός Ανάκλησης: " & "0x8C6D0026" & ", Μήνυμα: " & "Ο πελάτης είχε ανακληθεί και ξαναεισήχθη. Το issue fix έχει γίνει")
                                        Else
                                            ErrorsList.Add("Payee: " & InvestorList(i) & ", Κωδικός Ανάκλησης: Άγνωστος, Μήνυμα: Ανάκληση με Λάθος")
                                        End If
                                    End If
                                End If
                            Else
                                ' Without GreekErrors, each payee's request fragment is appended
                                ' so that all of them go out in one call after the loop.
                                BuildRequest = BuildRequest & CancelDigitalCustomers(InvestorList(i))
                            End If
                        Next
                        If Not GreekErrors Then
                            RequestID = SendCancelRecs(BuildRequest)
                            SuccessList = CheckInvestors(RequestID)
                            ' CheckInvestors' list is read at even indexes only, so it is taken as
                            ' pairs led by a payee ID. For example, four items reset the payees at
                            ' indexes 0 and 2 with the same four updates as the 0x8C6D0026 case.
                            For i As Integer = 0 To SuccessList.Count() - 1 Step 2
                                SQLHelper.UpdateSQLValuesByID(Connection, tblPayees, SuccessList(i), "", "Rejected")
                                SQLHelper.UpdateSQLValuesByID(Connection, tblPayees, SuccessList(i), "d04", "EnKindBenefitCategory")
                                SQLHelper.UpdateSQLValuesByID(Connection, tblPayees, SuccessList(i), "d05", "EnKindBenefitType")
                                SQLHelper.UpdateSQLValuesByID(Connection, tblPayees, SuccessList(i), "d08", "InvestorType")
                            Next
                        Else
                            ' With GreekErrors the failed entries are returned, one a line; none
                            ' gives an empty string.
                            RequestID = String.Join(vbNewLine, ErrorsList.ToArray())
                        End If
                        ' The batch path returns the request ID from SendCancelRecs, and the
                        ' GreekErrors path returns the joined error lines.
                        Return RequestID.ToString
                End Select
            Catch ex As Exception
                ' Any exception, including one from SQL or the service calls, is logged and
                ' replaced by a fixed English message.
                logger("Error", ex)
                Return "Error while Cancelling Customer"
            End Try
        End Function

    End Class
End Namespace
