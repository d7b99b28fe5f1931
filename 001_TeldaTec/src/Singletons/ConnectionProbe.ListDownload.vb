Imports System.IO
Imports System.Net
Imports System.Net.Security

Namespace Singletons
    Partial Friend Class ConnectionProbe

        ''' <summary>
        ''' The list text is downloaded for one of two client systems, with a second attempt that
        ''' uses credentials. It is cached in a file under a special folder and read back from that
        ''' file, then cut into entries; the values that follow each entry equal to key are kept
        ''' without duplicates, sorted, and given their alternate value.
        ''' </summary>
        Friend Function DownloadPage(ByVal key As String, ByVal ClientSystemInitial As String) As ArrayList
            Dim DIDFfiles As New ArrayList
            Dim JSONresult As String = StringTable.GetString(216418)
            Dim localFileName As String = ""
            ' SecurityProtocol is process-wide, so this setting also applies to every later web
            ' request in the program.
            ServicePointManager.SecurityProtocol = CType(EmbeddedResources.ReadInt32(198432), SecurityProtocolType)
            Dim filename As String
            Dim sr As StreamReader
            Dim entries As ArrayList

            Try
                ' When ClientSystemInitial matches neither system, nothing is downloaded and
                ' JSONresult keeps its initial value.
                If ClientSystemInitial = StringTable.GetString(142558) Then
                    localFileName = StringTable.GetString(218085)
                    Dim client As New TimedWebClient
                    client.Timeout = EmbeddedResources.ReadInt32(198444)
                    JSONresult = client.DownloadString(StringTable.GetString(216467))
                ElseIf ClientSystemInitial = StringTable.GetString(142569) Then
                    localFileName = StringTable.GetString(218104)
                    Dim client As New TimedWebClient
                    client.Timeout = EmbeddedResources.ReadInt32(198456)
                    JSONresult = client.DownloadString(StringTable.GetString(216917))
                End If
            Catch ex As Exception
                Try
                    If ClientSystemInitial = StringTable.GetString(142558) Then
                        localFileName = StringTable.GetString(218085)
                        ' The validation callback is process-wide and stays set after this method
                        ' returns. Any error in this second attempt is swallowed, so JSONresult
                        ' keeps whatever value it had before.
                        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
                        Dim credential As New NetworkCredential(StringTable.GetString(216645), StringTable.GetString(216656))
                        Dim client As New TimedWebClient With {.Timeout = EmbeddedResources.ReadInt32(198468), .Credentials = credential}
                        JSONresult = client.DownloadString(StringTable.GetString(216713))
                    ElseIf ClientSystemInitial = StringTable.GetString(142569) Then
                        localFileName = StringTable.GetString(218104)
                        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
                        Dim credential As New NetworkCredential(StringTable.GetString(216645), StringTable.GetString(216656))
                        Dim client As New TimedWebClient With {.Timeout = EmbeddedResources.ReadInt32(198480), .Credentials = credential}
                        JSONresult = client.DownloadString(StringTable.GetString(217095))
                    End If
                Catch ex2 As Exception
                End Try
            End Try

            filename = Environment.GetFolderPath(CType(EmbeddedResources.ReadInt32(198484), Environment.SpecialFolder))
            filename = filename & StringTable.GetString(216855)
            ' The folder is created on demand, so the writes below do not fail when it is missing.
            If If(Directory.Exists(filename), 1, 0) = EmbeddedResources.ReadInt32(198488) Then
                Dim Di As DirectoryInfo = New DirectoryInfo(filename)
                Di.Create()
            End If

            ' An existing file whose line count equals the stored number gets the download
            ' appended. Otherwise a changed download replaces the file, and an unchanged one
            ' appends the built-in list; a missing file is created with whatever JSONresult holds.
            If File.Exists(filename & StringTable.GetString(218123) & localFileName) Then
                Dim FSize As Integer = CInt(File.ReadAllLines(filename & StringTable.GetString(218123) & localFileName).Length)
                If FSize = EmbeddedResources.ReadInt32(198492) Then
                    ' AppendText adds to the end of the file and never truncates it.
                    Dim sw As StreamWriter = File.AppendText(filename & StringTable.GetString(218123) & localFileName)
                    sw.Write(JSONresult)
                    sw.Flush()
                    sw.Close()
                ElseIf JSONresult <> StringTable.GetString(216418) Then
                    Try
                        File.Delete(filename & StringTable.GetString(218123) & localFileName)
                        Dim sw As StreamWriter = File.AppendText(filename & StringTable.GetString(218123) & localFileName)
                        sw.Write(JSONresult)
                        sw.Flush()
                        sw.Close()
                    Catch ex As Exception
                    End Try
                Else
                    If ClientSystemInitial = StringTable.GetString(142558) Then
                        JSONresult = SingletonHolder014.Invoke()
                    ElseIf ClientSystemInitial = StringTable.GetString(142569) Then
                        JSONresult = SingletonHolder0163.Invoke()
                    End If
                    Dim sw As StreamWriter = File.AppendText(filename & StringTable.GetString(218123) & localFileName)
                    sw.Write(JSONresult)
                    sw.Flush()
                    sw.Close()
                End If
            Else
                Dim sw As StreamWriter = File.AppendText(filename & StringTable.GetString(218123) & localFileName)
                sw.Write(JSONresult)
                sw.Flush()
                sw.Close()
            End If

            ' The result is always built from the file, not straight from the download, so what
            ' the cache holds decides the list.
            sr = File.OpenText(filename & StringTable.GetString(218123) & localFileName)
            JSONresult = sr.ReadToEnd()
            sr.Close()
            sr.Dispose()
            JSONresult = CleanResponse(JSONresult)
            entries = New ArrayList
            entries.Clear()
            ' Explode's result is cast to ArrayList, which throws InvalidCastException when it is
            ' some other type.
            entries = CType(_parser.Explode(JSONresult), ArrayList)
            DIDFfiles.Clear()

            Dim lnc As Integer = entries.Count - EmbeddedResources.ReadInt32(198520)
            Dim i As Integer
            Dim found As Boolean
            Dim lastIndex, j As Integer
            ' i grows both by Step and by the line at the end of the body, so entries are read in
            ' fixed-size groups; each pass moves i on by the sum of the two.
            For i = EmbeddedResources.ReadInt32(198524) To lnc Step EmbeddedResources.ReadInt32(198648)
                If Replace(Replace(CStr(entries(i + EmbeddedResources.ReadInt32(198528))), StringTable.GetString(22696), "", EmbeddedResources.ReadInt32(198532), EmbeddedResources.ReadInt32(198536), CType(EmbeddedResources.ReadInt32(198540), CompareMethod)),
                           StringTable.GetString(22032), "", EmbeddedResources.ReadInt32(198544), EmbeddedResources.ReadInt32(198548), CType(EmbeddedResources.ReadInt32(198552), CompareMethod)) = key Then
                    found = EmbeddedResources.ReadInt32(198564) <> 0
                    lastIndex = DIDFfiles.Count - EmbeddedResources.ReadInt32(198568)
                    For j = EmbeddedResources.ReadInt32(198572) To lastIndex Step EmbeddedResources.ReadInt32(198608)
                        ' This linear search over the values already collected keeps the list free
                        ' of duplicates, at a cost that grows with the square of its length.
                        If DIDFfiles(j).ToString().Equals(Replace(Replace(CStr(entries(i + EmbeddedResources.ReadInt32(198576))), StringTable.GetString(22696), "", EmbeddedResources.ReadInt32(198580), EmbeddedResources.ReadInt32(198584), CType(EmbeddedResources.ReadInt32(198588), CompareMethod)),
                                                                  StringTable.GetString(22032), "", EmbeddedResources.ReadInt32(198592), EmbeddedResources.ReadInt32(198596), CType(EmbeddedResources.ReadInt32(198600), CompareMethod))) Then
                            found = EmbeddedResources.ReadInt32(198604) <> 0
                            Exit For
                        End If
                    Next
                    If If(found, 1, 0) = EmbeddedResources.ReadInt32(198612) Then
                        DIDFfiles.Add(Replace(Replace(CStr(entries(i + EmbeddedResources.ReadInt32(198616))), StringTable.GetString(22696), "", EmbeddedResources.ReadInt32(198620), EmbeddedResources.ReadInt32(198624), CType(EmbeddedResources.ReadInt32(198628), CompareMethod)),
                                              StringTable.GetString(22032), "", EmbeddedResources.ReadInt32(198632), EmbeddedResources.ReadInt32(198636), CType(EmbeddedResources.ReadInt32(198640), CompareMethod)))
                    End If
                End If
                ' Changing i inside a For loop shifts every following pass, so this line and the
                ' Step must be changed together.
                i = i + EmbeddedResources.ReadInt32(198644)
            Next

            ' Sorting happens before the alternate values are added, so the order follows the bare
            ' values.
            DIDFfiles = SortList(DIDFfiles)
            Dim lastFile As Integer = DIDFfiles.Count - EmbeddedResources.ReadInt32(198652)
            For k As Integer = EmbeddedResources.ReadInt32(198656) To lastFile Step EmbeddedResources.ReadInt32(198660)
                ' Each item becomes its value, a separator and the alternate value found for it.
                DIDFfiles(k) = DIDFfiles(k) & StringTable.GetString(11737) & FindAlternateValue(CStr(DIDFfiles(k)))
            Next
            Return DIDFfiles
        End Function

        Friend Function IsPageCached(ByVal pageName As String) As Boolean
            Return CheckPageCache(pageName)
        End Function

        Friend Function TryFetchPage(ByVal invoiceType As String, ByVal code As String, ByVal category As String, ByVal reserved As String, ByVal ClientSystemInitial As String, ByVal overwrite As Boolean) As Boolean
            Return HasCombinationForMode(invoiceType, code, category, reserved, ClientSystemInitial, overwrite)
        End Function

        Friend Function ResolvePage(ByVal code As String, ByVal category As String, ByVal ClientSystemInitial As String, ByVal overwrite As Boolean) As Boolean
            ' The stored default is returned when ClientSystemInitial matches neither system.
            Dim rValue As Boolean = EmbeddedResources.ReadInt32(198664) <> 0
            If ClientSystemInitial = StringTable.GetString(142558) Then
                rValue = HasCustomerCodeAndCategory("", code, category, overwrite, EmbeddedResources.ReadInt32(198676) <> 0)
            ElseIf ClientSystemInitial = StringTable.GetString(142569) Then
                rValue = HasVendorCodeAndCategory("", code, category, overwrite, EmbeddedResources.ReadInt32(198688) <> 0)
            End If
            Return rValue
        End Function

    End Class

End Namespace
