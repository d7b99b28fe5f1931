' Builds a two-dimensional text table for display from saved settings and one database lookup.
' BuildTable reads several values from the same settings section, decodes them with DecodeValue,
' derives a home flag, and writes fixed labels and these values into fixed cells. One cell comes
' from QueryRowText, which builds a connection from the two filter fields and reads a single row.
' When the decoded header matches one special text, both methods take a shortcut: BuildTable
' forces the header and home flag, and QueryRowText returns fixed text without opening the
' connection.
Namespace Singletons
Partial Friend Class DataQueryService

    <DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
    Private FilterValueOne As String
    <DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
    Private FilterValueTwo As String

#Region "Gerador com todos os cadastros"

    Friend Function BuildTable() As Array

        ' Runs before any setting is read; QueryRowText begins with the same call.
        SingletonHolder097.Invoke(SingletonHolder054.Invoke(), SingletonHolder0992.Invoke(StringTable.GetString(7948)))
        Dim aRETORNO As Array = ArrayHolder.Array, m_Resultado As String(,)

        'Cabeçalho
        Dim sCabeçalho As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196211), ""))
        ' All four reads use the same section key and differ only in the entry key, with an empty
        ' default.
        Dim sRemessas As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196220), ""))
        Dim sRetornos As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8060), ""))
        Dim sHome As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8069), ""))
        sHome = DecodeValue(EmbeddedResources.ReadInt32(215580), sHome)
        ' Or evaluates both comparisons. sHome becomes the first fixed value when it equals a
        ' fixed text or the empty text, and the second fixed value otherwise.
        If SingletonHolder23.Compare(sHome, StringTable.GetString(941), EmbeddedResources.ReadInt32(215584) <> 0) = EmbeddedResources.ReadInt32(215588) Or SingletonHolder23.Compare(sHome, "", EmbeddedResources.ReadInt32(215592) <> 0) = EmbeddedResources.ReadInt32(215596) Then
            sHome = StringTable.GetString(10134)
        Else : sHome = StringTable.GetString(60016)
        End If
        ' Comes after the home choice so that it overrides it: a matching header also forces sHome
        ' back to the first value.
        If SingletonHolder23.Compare(DecodeValue(EmbeddedResources.ReadInt32(215600), sCabeçalho), StringTable.GetString(36453), EmbeddedResources.ReadInt32(215604) <> 0) = EmbeddedResources.ReadInt32(215608) Then
            sCabeçalho = StringTable.GetString(36453)
            sHome = StringTable.GetString(10134)
        End If
        ' The matrix is sized from stored integers, and each write below addresses one cell by a
        ' stored row and column pair.
        Dim sMatriz(,) As String = SingletonHolder0272.Invoke(EmbeddedResources.ReadInt32(215612), EmbeddedResources.ReadInt32(215616))
        ' The ten writes mix fixed labels with the decoded header, decoded returns value, query
        ' result and home flag. Changing the table layout means changing the stored coordinates as
        ' well.
        SingletonHolder046.Invoke(sMatriz, EmbeddedResources.ReadInt32(215620), EmbeddedResources.ReadInt32(215624), StringTable.GetString(269723))
        SingletonHolder046.Invoke(sMatriz, EmbeddedResources.ReadInt32(215628), EmbeddedResources.ReadInt32(215632), DecodeValue(EmbeddedResources.ReadInt32(215636), sCabeçalho))
        SingletonHolder046.Invoke(sMatriz, EmbeddedResources.ReadInt32(215640), EmbeddedResources.ReadInt32(215644), StringTable.GetString(269732))
        SingletonHolder046.Invoke(sMatriz, EmbeddedResources.ReadInt32(215648), EmbeddedResources.ReadInt32(215652), StringTable.GetString(269739))
        SingletonHolder046.Invoke(sMatriz, EmbeddedResources.ReadInt32(215656), EmbeddedResources.ReadInt32(215660), StringTable.GetString(269776))
        SingletonHolder046.Invoke(sMatriz, EmbeddedResources.ReadInt32(215664), EmbeddedResources.ReadInt32(215668), DecodeValue(EmbeddedResources.ReadInt32(215672), sRetornos))
        SingletonHolder046.Invoke(sMatriz, EmbeddedResources.ReadInt32(215676), EmbeddedResources.ReadInt32(215680), StringTable.GetString(269807))
        ' Calls QueryRowText, which opens its own connection, so building the table always costs
        ' one database round trip unless the header shortcut applies.
        SingletonHolder046.Invoke(sMatriz, EmbeddedResources.ReadInt32(215684), EmbeddedResources.ReadInt32(215688), QueryRowText())
        SingletonHolder046.Invoke(sMatriz, EmbeddedResources.ReadInt32(215692), EmbeddedResources.ReadInt32(215696), StringTable.GetString(269858))
        SingletonHolder046.Invoke(sMatriz, EmbeddedResources.ReadInt32(215700), EmbeddedResources.ReadInt32(215704), sHome)
        m_Resultado = sMatriz

        ' A String(,) widens to Array directly, so the initial value from ArrayHolder is simply
        ' replaced.
        aRETORNO = m_Resultado

        Return aRETORNO
    End Function

    Private Function QueryRowText() As String

        SingletonHolder097.Invoke(SingletonHolder054.Invoke(), SingletonHolder0992.Invoke(StringTable.GetString(7948)))
        Dim sRETORNO As String = ""
        Dim sCabeçalho As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196211), ""))
        Dim sRetornos As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196220), ""))
        Dim cn As SqlClient.SqlConnection = SingletonHolder04.Execute()
        With cn
            ' The connection text is made from five pieces: fixed text around the two decoded
            ' filter values.
            Dim aConexao As String() = StringArrayFactory.Create(EmbeddedResources.ReadInt32(215708))
            aConexao(EmbeddedResources.ReadInt32(215712)) = StringTable.GetString(269511)
            aConexao(EmbeddedResources.ReadInt32(215716)) = DecodeValue(EmbeddedResources.ReadInt32(215720), FilterValueOne)
            aConexao(EmbeddedResources.ReadInt32(215724)) = StringTable.GetString(267558)
            aConexao(EmbeddedResources.ReadInt32(215728)) = DecodeValue(EmbeddedResources.ReadInt32(215732), FilterValueTwo)
            aConexao(EmbeddedResources.ReadInt32(215736)) = StringTable.GetString(267579)
            Marker129.Invoke(cn, SingletonHolder101.Execute(aConexao))
        End With
        Dim cm As SqlClient.SqlCommand = Marker097.Execute()
        SingletonHolder1432.Invoke(cm, cn)

        Try
            ' Same header check as in BuildTable. On a match, fixed text is returned before the
            ' connection is opened, so no close is needed on this path.
            If SingletonHolder23.Compare(DecodeValue(EmbeddedResources.ReadInt32(215740), sCabeçalho), StringTable.GetString(36453), EmbeddedResources.ReadInt32(215744) <> 0) = EmbeddedResources.ReadInt32(215748) Then
                Return StringTable.GetString(269891)
            Else
                With cm
                    ' The command text is built from the decoded header and returns settings
                    ' between fixed pieces, in the same five-slot pattern as the connection.
                    Dim aComando As String() = StringArrayFactory.Create(EmbeddedResources.ReadInt32(215752))
                    aComando(EmbeddedResources.ReadInt32(215756)) = StringTable.GetString(267995)
                    aComando(EmbeddedResources.ReadInt32(215760)) = DecodeValue(EmbeddedResources.ReadInt32(215764), sCabeçalho)
                    aComando(EmbeddedResources.ReadInt32(215768)) = StringTable.GetString(267864)
                    aComando(EmbeddedResources.ReadInt32(215772)) = DecodeValue(EmbeddedResources.ReadInt32(215776), sRetornos)
                    aComando(EmbeddedResources.ReadInt32(215780)) = StringTable.GetString(22308)
                    SingletonHolder112.Invoke(cm, SingletonHolder101.Execute(aComando))
                End With
                SingletonHolder055.Invoke(cn)
                Dim dr As SqlClient.SqlDataReader = SingletonHolder1333.Invoke(cm)
                If Marker136.Invoke(dr) Then
                    ' Only the first row is read, even if the query returns more.
                    Dim bLeitura As Boolean = SingletonHolder003.Invoke(dr)
                    ' Two named columns are joined with a fixed separator between them, then
                    ' passed through the same conversion used for setting values.
                    sRETORNO = SingletonHolder0122.Invoke(SingletonHolder102.Execute(SingletonHolder102.Execute(SingletonHolder028.Invoke(dr, StringTable.GetString(268066)), StringTable.GetString(36450)), SingletonHolder028.Invoke(dr, StringTable.GetString(268081))))
                End If
                ' Closes on the success path; the Catch below closes on failure.
                SingletonHolder108.Invoke(cn)
            End If
        Catch ex As Exception
            ' The exception is swallowed, so the caller receives sRETORNO, which is empty unless
            ' it was set before the failure.
            SingletonHolder108.Invoke(cn)
        End Try

        Return sRETORNO
    End Function

#End Region

End Class
End Namespace
