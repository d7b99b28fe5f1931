Option Explicit On
Imports renneLia.PublicFunctions
Imports Singletons

Namespace TeldaTec.MyDataApi

    Partial Public Class RequestVatInfo


        ''' <summary>
        ''' The one gateway instance. The constructor configures it, Request clears and fills it,
        ''' and the getter methods read their results back from it.
        ''' </summary>
        Dim _client As ReportGateway = New ReportGateway()
        Dim _lastMessage As String = ""

        ''' <summary>
        ''' The gateway is set up in order: Initialize first, then name, header, footer, path,
        ''' description, source and separator, then target, query, format and title. After that,
        ''' setVatRequestData sets the name again from the same VAT number.
        ''' </summary>
        Public Sub New(ByVal AADEUserID As String, ByVal OcpApimSubscriptionKey As String _
                       , ByVal ExecuteEntityVatNumber As String, ByVal User As String, ByVal Key As String, ByVal Test_env As Boolean)


            SendCultureSetting()

            _client.Initialize()
            Dim UserData As DataQueryService = _client.CreateEntry()

            _client.SetName(ExecuteEntityVatNumber)
            _client.SetHeader(AADEUserID)
            _client.SetFooter(OcpApimSubscriptionKey)
            ' The path is the UTF-8 conversion of what the entry's ValidateCredentials returns for
            ' User and Key.
            _client.SetPath(ConvertoUTF8(UserData.ValidateCredentials(User, Key)))
            _client.SetDescription(User)
            _client.SetSource(Key)
            _client.SetSeparator(Type_Request_Content.x_www_form_urlencoded)

            Dim VAT_part1 As String = Chrs(Asc(Chrs(Asc(Chrs(AscW(_lastMessage)) + 5959) + 8060))).ToUpper
            Dim VAT_part2 As String = Chrs(Asc(Chrs(Asc(Chrs(AscW(_lastMessage)) + 5959) + 8069))).ToUpper
            Dim VAT_part3 As String = Chrs(Asc(Chrs(Asc(Chrs(AscW(_lastMessage)) + 5959) + 8078))).ToUpper


            _client.SetTarget(UserData.DecodeValue(1, myDATA.Prefix & VAT_part1 & myDATA.Postfix))            'VAT1
            _client.SetQuery(UserData.DecodeValue(2, myDATA.Prefix & VAT_part2 & myDATA.Postfix))             'VAT2
            _client.SetFormat(UserData.DecodeValue(3, myDATA.Prefix & VAT_part3 & myDATA.Postfix))            'VAT3

            ' The title is forced to False when DataQueryService.IsSuccess is set; otherwise it
            ' follows Test_env.
            If DataQueryService.IsSuccess Then
                _client.SetTitle(False)
            Else
                _client.SetTitle(Test_env)
            End If

            Me.setVatRequestData(ExecuteEntityVatNumber)

            ' When both User and Key are ".", the earlier values are overwritten. Target is
            ' emptied, query and format come from BuildCredentialToken, and the title follows
            ' Test_env regardless of IsSuccess.
            If User = "." And Key = "." Then
                _client.SetDescription(User)
                _client.SetSource(Key)
                _client.SetTarget("")
                _client.SetQuery(UserData.BuildCredentialToken(User, Key))             ' Ontotita Xristi
                _client.SetFormat(UserData.BuildCredentialToken(User, Key))             ' Key Xristi
                _client.SetTitle(Test_env)
            End If


        End Sub


        ''' <summary>
        ''' The row list is cleared first, so each call starts a fresh result set before the inputs
        ''' are normalised and passed to FetchVatInfoPage.
        ''' </summary>
        Public Sub Request(ByVal maxPages As Integer, ByVal SearchParam As String(), ByVal nextPageKeys As String(), Optional ByVal groupedData As Boolean = False, Optional ByVal GreekErrors As Boolean = False)

            _client.GetRowList().Clear()

            ' A missing array becomes two empty strings plus the UTF-8 default note. A shorter
            ' array is copied over these defaults, so {"A"} becomes {"A", "", note}.
            If IsNothing(SearchParam) Then
                Dim Params(2) As String
                Params(0) = ""
                Params(1) = ""
                Params(2) = ConvertoUTF8(_client.GetDefaultNote())
                SearchParam = Params
            ElseIf SearchParam.Count < 3 Then
                Dim Params(2) As String
                Params(0) = ""
                Params(1) = ""
                Params(2) = ConvertoUTF8(_client.GetDefaultNote())
                SearchParam.CopyTo(Params, 0)
                SearchParam = Params
            End If
            ' nextPageKeys must be Nothing or hold exactly two entries. Nothing becomes two empty
            ' strings; any other length throws ArgumentException.
            If IsNothing(nextPageKeys) Then
                Dim Keys(1) As String
                Keys(0) = ""
                Keys(1) = ""
                nextPageKeys = Keys
            ElseIf nextPageKeys.Count = 2 = False Then
                Throw New ArgumentException("translate_myDATA240x")
            End If

            FetchVatInfoPage(ConvertoUTF8(_client.GetDefaultKey()), ConvertoUTF8(_client.GetDefaultName()), nextPageKeys(0), nextPageKeys(1), groupedData, _client.GetDefaultLabel(), maxPages, ConvertoUTF8(_client.GetDefaultNote()), SearchParam, GreekErrors)

        End Sub

        ''' <summary>
        ''' The error text is the gateway's meta value, converted to UTF-8.
        ''' </summary>
        Public Function getErrorMessage() As String

            Return ConvertoUTF8(_client.GetMetaValue())

        End Function

        Public Function getVatInfo() As DataTable

            Return BuildVatInfoTable()

        End Function

        ''' <summary>
        ''' Returns the key pair read by ReadVatPair, which has the two-entry shape that Request
        ''' accepts as nextPageKeys.
        ''' </summary>
        Public Function getNextPageKeys() As String()

            Return ReadVatPair()

        End Function

        ''' <summary>
        ''' Επιστρέφει αν υπάρχει τιμολόγιο που να περιέχει κωδικό Ειδούς που δεν υπάρχει στο Aπαντητικό Είδη-Συγκεντρωτικός Πίνακας.
        ''' </summary>
        Public Function getUnclassified() As DataTable
            Dim data As DataTable = getVatInfo()

            ' The loop runs backwards so that RemoveAt does not shift rows not yet visited. A row
            ' is dropped as soon as any column whose name contains "TYPE_CODE" (case-insensitive)
            ' holds non-empty text.
            For r As Integer = data.Rows.Count - 1 To 0 Step -1
                Dim exists As Boolean = False
                For c = 0 To data.Columns.Count - 1
                    If [UCase](data.Columns(c).ColumnName.ToString).Contains([UCase]("Type_Code")) Then
                        If data.Rows(r).Item(c).ToString <> "" Then
                            exists = True
                            Exit For
                        End If
                    End If
                Next

                If exists Then data.Rows.RemoveAt(r)
            Next
            Return data
        End Function

        ''' <summary>
        ''' Επιστρέφει ένα <see cref="Dictionary"/> με το κωδικό Ειδούς αντιστοιχισμένο στο άθροισμα Ειδών-Είδη Συγκεντρωτικός Πίνακας.
        ''' </summary>
        Public Function getCodeSums(Optional removeZeroValues As Boolean = False) As Dictionary(Of String, Double)
            Dim retVal As New Dictionary(Of String, Double)
            retVal.Clear()
            Dim data As DataTable = New DataTable
            data = getVatInfo()

            ' Keys are the column names that are numeric, each starting at 0.0; all other columns
            ' are ignored.
            For i = 0 To data.Columns.Count - 1
                If IsNumeric(data.Columns(i).ColumnName) Then
                    retVal.Add(data.Columns(i).ColumnName, 0.0)
                End If
            Next

            For r = 0 To data.Rows.Count - 1
                For col = 0 To retVal.Count - 1
                    ' Non-numeric cells are skipped. The running sum is rounded to two decimals
                    ' after each addition, so cells 1.234 and 2.5 give 1.23 and then 3.73.
                    If IsNumeric(data.Rows(r)(retVal.Keys(col).ToString)) Then
                        retVal(retVal.Keys(col)) = Math.Round(retVal(retVal.Keys(col)) + data.Rows(r)(retVal.Keys(col).ToString), 2)
                    End If
                Next
            Next

            If removeZeroValues Then
                ' The loop runs backwards so that removing a key does not skip the next one. Only
                ' totals that are exactly 0.0 after rounding are removed.
                For col = retVal.Count - 1 To 0 Step -1
                    If retVal(retVal.Keys(col)) = 0.0 Then
                        Dim asd As Boolean = retVal.Remove(retVal.Keys(col))
                    End If
                Next
            End If


            Return retVal
        End Function


        ''' <summary>
        ''' Sets the gateway name to the given VAT number, the same value the constructor already
        ''' set.
        ''' </summary>
        Private Sub setVatRequestData(ByVal vatNumber As String)
            _client.SetName(vatNumber)
        End Sub


    End Class

End Namespace
