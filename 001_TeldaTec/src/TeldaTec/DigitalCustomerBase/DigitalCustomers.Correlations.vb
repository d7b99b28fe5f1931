' Submits a correlation request through the data source's entry and connection objects and turns
' the outcome into one status string. Checks run in order: a caption equal to DemoUser, then any
' category code already set on the shared DataQueryService state, then the processed flag, then
' the six listed error codes after InitializeMarkApiPOST. Only when the data source reports a
' connection is ExecuteRequest called. LastResponse, LastErrorMessage and
' VSendCustomerCorrelations are then read to build the text. Any exception becomes
' UnexpectedError.
Imports System.Web.Script.Serialization
Imports TeldaTec.AadeServices
Imports TeldaTec.DigitalCustomerBase
Imports Newtonsoft.Json
Imports Singletons

Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers

    ''' <summary>
    ''' The function name is used as the result variable, so each Exit Function returns whatever was
    ''' last assigned to it.
    ''' </summary>
    Public Function SendCustomerCorrelations(correlation As Correlation, Optional ByVal GreekErrors As Boolean = False) As String

        ' GetCaption returns Object, so the comparison with DemoUser below is late-bound. On a
        ' match the function returns ValidateId and passes it to SetSeparator without touching
        ' DataQueryService.
        Dim myDataUserId As Object = _dataSource.GetCaption()
        If myDataUserId = DemoUser Then
            SendCustomerCorrelations = ValidateId
            _dataSource.SetSeparator(SendCustomerCorrelations)
            Exit Function
        End If

        ' CategoryCode is read on the DataQueryService type itself, not on ConnectionInstance. A
        ' value left over from an earlier call makes this method return at once.
        Dim ConnectionInstance As DataQueryService = _dataSource.CreateEntry()
        If DataQueryService.CategoryCode <> vbNullString Then
            _dataSource.SetSeparator(DataQueryService.CategoryCode)
            SendCustomerCorrelations = DataQueryService.CategoryCode
            Exit Function
        End If

        Dim Converter As ConnectionProbe = _dataSource.CreateBuilder()
        Try
            SendCustomerCorrelations = “”
            ' When ProcessedFlag is set, the method returns an empty string before any POST is
            ' initialised.
            If DataQueryService.ProcessedFlag Then Exit Function

            ' InitializeMarkApiPOST can set the shared CategoryCode. Any value it sets becomes the
            ' result and is then checked against the error codes.
            ConnectionInstance.InitializeMarkApiPOST(_dataSource.GetSerialNumber(), _dataSource.GetSerialCode())
            If DataQueryService.CategoryCode <> vbNullString Then SendCustomerCorrelations = DataQueryService.CategoryCode

            ' Or evaluates all six Contains calls. A match returns the category code itself. A
            ' non-matching code is kept as the result only if the data source is not connected.
            If SendCustomerCorrelations.Contains("ERROR_CODE_1") Or SendCustomerCorrelations.Contains("ERROR_CODE_2") Or
               SendCustomerCorrelations.Contains("ERROR_CODE_3") Or SendCustomerCorrelations.Contains("ERROR_CODE_4") Or
               SendCustomerCorrelations.Contains("ERROR_CODE_5") Or SendCustomerCorrelations.Contains("ERROR_CODE_6") Then Exit Function

            If _dataSource.IsConnected() = True Then

                SendCustomerCorrelations = ExecuteRequest(CStr(_dataSource.GetDefaultKey()), CStr(_dataSource.GetDefaultName()), correlation, CBool(_dataSource.GetDefaultLabel()), GreekErrors)
                SendCustomerCorrelations = “”

                If LastResponse() = "ERROR" Then
                    SendCustomerCorrelations = SendCustomerCorrelationsError & LastErrorMessage()
                Else

                    ' LinesList keeps the raw last response. It is appended only when no error
                    ' lines are produced.
                    Dim LinesList As New ArrayList
                    LinesList.Clear()
                    LinesList.Add(LastResponse())
                    Dim ErrorsList As New ArrayList
                    ErrorsList.Clear()

                    ErrorsList = VSendCustomerCorrelations(GreekErrors)

                    Dim TempElement As String = ""
                    ' ArrayList items are Object, so StartsWith and Contains are late-bound. Lines
                    ' are joined with vbNewLine. If the first line is empty, the next line is
                    ' still treated as the first one.
                    For INUMBER As Integer = 0 To ErrorsList.Count - 1
                        If TempElement = "" Then

                            If GreekErrors Then

                                If ErrorsList(INUMBER).StartsWith("ROW_MARKER") And ErrorsList(INUMBER).Contains("GetdeSendCustomerCorrelationsErrorInvoiceerrorstartingto") Then
                                    Dim RowParts() As String = ErrorsList(INUMBER).Split(":")
                                    If RowParts.Count > 1 Then
                                        ' For "ROW_MARKER 3 …to: 12", splitting on ":" gives
                                        ' "ROW_MARKER 3 …to" and " 12". Token 1 of each is "3" and
                                        ' "12", which gives "ROW_PREFIX3ROW_SEPARATOR12". A part
                                        ' with fewer than two space-separated tokens throws, and
                                        ' the Catch turns that into UnexpectedError.
                                        ErrorsList(INUMBER) = "GREEK_ROW_PREFIX" & RowParts(0).Split(" "c)(1) & "ROW_SEPARATOR" & RowParts(1).Split(" "c)(1)
                                    Else
                                        ErrorsList(INUMBER) = "GREEK_ROW_ERROR"
                                    End If
                                End If

                                ' In Greek mode, each line, rewritten or not, is passed through
                                ' the converter's ToTextValueLegacy before it is appended.
                                TempElement = Converter.ToTextValueLegacy(CStr(ErrorsList(INUMBER)))
                            Else

                                If ErrorsList(INUMBER).StartsWith("ROW_MARKER") And ErrorsList(INUMBER).Contains("GetdeSendCustomerCorrelationsErrorInvoiceerrorstartingto") Then
                                    Dim RowParts() As String = ErrorsList(INUMBER).Split(":")
                                    If RowParts.Count > 1 Then
                                        ErrorsList(INUMBER) = "ROW_PREFIX" & RowParts(0).Split(" "c)(1) & "ROW_SEPARATOR" & RowParts(1).Split(" "c)(1)
                                    Else
                                        ErrorsList(INUMBER) = "ROW_ERROR"
                                    End If
                                End If

                                TempElement = CStr(ErrorsList(INUMBER))
                            End If
                        Else

                            If GreekErrors Then

                                If ErrorsList(INUMBER).StartsWith("ROW_MARKER") And ErrorsList(INUMBER).Contains("GetdeSendCustomerCorrelationsErrorInvoiceerrorstartingto") Then
                                    Dim RowParts() As String = ErrorsList(INUMBER).Split(":")
                                    If RowParts.Count > 1 Then
                                        ErrorsList(INUMBER) = "GREEK_ROW_PREFIX" & RowParts(0).Split(" "c)(1) & "ROW_SEPARATOR" & RowParts(1).Split(" "c)(1)
                                    Else
                                        ErrorsList(INUMBER) = "GREEK_ROW_ERROR"
                                    End If
                                End If

                                TempElement = TempElement & vbNewLine & Converter.ToTextValueLegacy(CStr(ErrorsList(INUMBER)))
                            Else

                                If ErrorsList(INUMBER).StartsWith("ROW_MARKER") And ErrorsList(INUMBER).Contains("GetdeSendCustomerCorrelationsErrorInvoiceerrorstartingto") Then
                                    Dim RowParts() As String = ErrorsList(INUMBER).Split(":")
                                    If RowParts.Count > 1 Then
                                        ErrorsList(INUMBER) = "ROW_PREFIX" & RowParts(0).Split(" "c)(1) & "ROW_SEPARATOR" & RowParts(1).Split(" "c)(1)
                                    Else
                                        ErrorsList(INUMBER) = "ROW_ERROR"
                                    End If
                                End If

                                TempElement = TempElement & vbNewLine & ErrorsList(INUMBER)
                            End If
                        End If
                    Next

                    ' The error lines are appended after the SendCustomerCorrelationsError prefix
                    ' when the result is empty. Otherwise they go on a new line after it.
                    If SendCustomerCorrelations = "" Then
                        SendCustomerCorrelations = SendCustomerCorrelationsError & TempElement
                    Else
                        SendCustomerCorrelations = SendCustomerCorrelations & vbNewLine & TempElement
                    End If

                    ' Equality here means VSendCustomerCorrelations returned no lines (or only
                    ' empty ones). The raw response saved in LinesList is then appended instead.
                    If SendCustomerCorrelations = SendCustomerCorrelationsError Then

                        If LinesList.Count > 0 Then SendCustomerCorrelations = SendCustomerCorrelations & LinesList(0)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Failures from any of the calls or splits inside the Try are reported only as
            ' UnexpectedError. The exception details are discarded.
            SendCustomerCorrelations = UnexpectedError
            Exit Function
        End Try

    End Function

End Class
End Namespace
