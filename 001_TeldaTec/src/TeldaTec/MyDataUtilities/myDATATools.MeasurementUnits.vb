' Requests the measurement-unit lookup table from the MIS platform through a DataExchange. It
' turns the "//Unit" nodes of the response into a dictionary of unit_Code and unit_Descr values
' and writes that dictionary to a cached entity folder. Error responses end the call early with a
' code and message dictionary. Otherwise the caller gets back only service information, not the
' units themselves.
Imports System.IO.Compression
Imports System.Web
Imports System.Xml.Serialization
Imports TeldaTec.MyDataUtilities.MyDataObjectsProcessing
Imports Newtonsoft
Imports System.Security.Cryptography

Namespace TeldaTec.MyDataUtilities
    Partial Public Class myDATATools

        ''' <summary>
        ''' Πηγή: ΗΔΙΚΟ -> 3.6_Συχνές_Ερωτήσεις-FAQ_v2.pdf
        ''' Τελευταία ενημέρωση (28/02/2022)
        ''' </summary>
        Public Function getMeasurementUnit(Optional English As Boolean = False) As Dictionary(Of String, Object)

            Dim exc As New DataExchange(MyDataObjectsProcessing.myDATAPlatform.MIS, currenDescribePath, classroot)
            Dim resultObject As New Dictionary(Of String, Object)
            Dim dataFoundCorrectly As Boolean = True

            Dim collect As New Dictionary(Of String, Object)

            ' When the request itself fails, no response is read and dataFoundCorrectly becomes
            ' False, which is passed on in the returned service information.
            If (exc.SendRequestAndGetResponse(7948)) Then

                Dim response = getHTTP_ResponseVyID()

                ' The login error code is checked before response.Success, so a credentials
                ' failure reports the API's own message rather than the generic network message.
                If (exc.ApiException = "ΜΥΔ-001") Then
                    'Σύνδεση / Login Failed (Λάθος Όνομα χρήστη ή κωδικός πρόσβασης)
                    resultObject.Add(CodeMsg, ApplicationData.ApplicationException)
                    resultObject.Add(MessageErrorMsg, exc.ApiExceptionMessage)
                    Return resultObject
                ElseIf (response.Success = False) Then
                    resultObject.Add(CodeMsg, ApplicationData.myDataAPIConnection)
                    resultObject.Add(MessageErrorMsg, Messages.networkCredentailsError)
                    Return resultObject
                ElseIf (response.ApplicationException = True) Then
                    resultObject.Add(CodeMsg, response.ApplicationCode)
                    resultObject.Add(MessageErrorMsg, response.ApplicationExceptionMessage)
                    Return resultObject
                Else

                    ' The path is created under the same folder names that the cache write below
                    ' uses.
                    Call createPath(exc, ApplicationData.ApplicationFolders.MyDataEntities, "ΒΟΗΘΗΤΙΚΟΙ ΠΙΝΑΚΕΣ", "MeasurementUnit")

                    Call genericELTAsDictionary(exc, Me, response, "//Unit", collect, {"unit_Code",
                                                                                      "unit_Descr"}, True)

                    Call createFoldersSetDataToCacheFromDictionary(ApplicationData.MyDataEntitySets.MeasurementUnit, exc, ExcludeNull(collect), ApplicationData.ApplicationFolders.MyDataEntities, False, "ΒΟΗΘΗΤΙΚΟΙ ΠΙΝΑΚΕΣ", "MeasurementUnit")

                End If

            Else
                dataFoundCorrectly = False
            End If


            ' The dictionary is rebuilt so that the returned object holds only what
            ' addResponseServiceInformation adds, on both the success path and the request-failure
            ' path.
            resultObject = New Dictionary(Of String, Object)
            Call addResponseServiceInformation(resultObject,
                                               exc,
                                               dataFoundCorrectly,
                                               classroot.vatSellerInUse,
                                               myDATAPlatform.MIS,
                                               classroot.companyVatNumber)
            Return resultObject


        End Function
    End Class
End Namespace
