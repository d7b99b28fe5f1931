Imports System.Data.SqlClient


Namespace Singletons
Partial Friend Class DataQueryService

    ''' <summary>
    ''' Returns a six-column table of the rows the licence database holds for source. On any
    ''' exception the catch closes the connection and the table comes back as built so far: columns
    ''' only, or with the rows added before the failure.
    ''' </summary>
    Friend Function LoadTable(ByVal source As String) As DataTable

        Dim table As DataTable = New DataTable()
        ' Rows are later filled by these same column names, so a name changed here must be changed
        ' in the row assignments too.
        Dim ca As DataColumn = table.Columns.Add(StringTable.GetString(271458))
        Dim caType As DataColumn = table.Columns.Add(StringTable.GetString(249231))

        Dim cNameFull As DataColumn = table.Columns.Add(StringTable.GetString(271465))

        Dim cNameShort As DataColumn = table.Columns.Add(StringTable.GetString(271496))

        Dim cInput As DataColumn = table.Columns.Add(StringTable.GetString(239220))

        Dim cCustom As DataColumn = table.Columns.Add(StringTable.GetString(271511))

        Dim connection As SqlConnection = New SqlConnection()
        Dim connectionRef As SqlConnection = connection
        ' The server and database come from FilterValueOne and FilterValueTwo, which the gateway
        ' constructor fills; DecodeValue currently returns its text unchanged.
        connectionRef.ConnectionString = StringTable.GetString(267344) & DecodeValue(EmbeddedResources.ReadInt32(216580), FilterValueOne) & StringTable.GetString(267558) & DecodeValue(EmbeddedResources.ReadInt32(216592), FilterValueTwo) & StringTable.GetString(267579)

        Dim command As SqlCommand = New SqlCommand()
        command.Connection = connection

        Try
            ' Source is passed as the @source parameter rather than joined into the SQL text.
            command.CommandText = StringTable.GetString(270995) & "@source" & StringTable.GetString(271538)
            command.Parameters.AddWithValue("@source", source)
            connection.Open()
            Dim reader As SqlDataReader = command.ExecuteReader()

            If (reader.HasRows) Then

                ' The first column is a running number: it starts at this stored value and grows
                ' by a stored step for each row read.
                Dim index As Integer = EmbeddedResources.ReadInt32(216600)
                While (reader.Read())
                    Dim newRow As DataRow = table.NewRow()
                    newRow(StringTable.GetString(271458)) = index
                    newRow(StringTable.GetString(249231)) = reader(StringTable.GetString(271377))
                    newRow(StringTable.GetString(271465)) = reader(StringTable.GetString(271392))
                    newRow(StringTable.GetString(271496)) = reader(StringTable.GetString(271419))
                    ' Two replacements run in order, and the second searches the output of the
                    ' first. The same pair is applied to the custom column below.
                    newRow(StringTable.GetString(239220)) = Replace(Replace(CStr(reader(StringTable.GetString(239220))), StringTable.GetString(14273), StringTable.GetString(271438), EmbeddedResources.ReadInt32(216604), EmbeddedResources.ReadInt32(216608), CType(EmbeddedResources.ReadInt32(216612), CompareMethod)), StringTable.GetString(941), StringTable.GetString(271449), EmbeddedResources.ReadInt32(216616), EmbeddedResources.ReadInt32(216620), CType(EmbeddedResources.ReadInt32(216624), CompareMethod))
                    newRow(StringTable.GetString(271511)) = Replace(Replace(CStr(reader(StringTable.GetString(270452))), StringTable.GetString(14273), StringTable.GetString(271438), EmbeddedResources.ReadInt32(216628), EmbeddedResources.ReadInt32(216632), CType(EmbeddedResources.ReadInt32(216636), CompareMethod)), StringTable.GetString(941), StringTable.GetString(271449), EmbeddedResources.ReadInt32(216640), EmbeddedResources.ReadInt32(216644), CType(EmbeddedResources.ReadInt32(216648), CompareMethod))

                    index += EmbeddedResources.ReadInt32(216652)
                    ' The row joins the table only after every cell is set, so a failing
                    ' conversion leaves out the whole row.
                    table.Rows.Add(newRow)

                End While
            End If

            ' The catch closes the connection as well, so it is closed on both the normal and the
            ' failing path.
            connection.Close()

        Catch ex As System.Exception
            connection.Close()
        End Try

        Return table

    End Function

    ''' <summary>
    ''' Looks up one value for source and code, using one of two query texts chosen by mode. Any
    ''' other mode leaves the command text empty, so executing it throws and the catch's text is
    ''' returned.
    ''' </summary>
    Friend Function LookupValue(ByVal source As String, ByVal code As String, ByVal mode As Integer) As String
        Dim result As String = ""

        ' One particular code is replaced by a code read from the application settings before the
        ' query runs.
        If (code = StringTable.GetString(248082)) Then
            code = DecodeValue(EmbeddedResources.ReadInt32(216664), CStr(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(270167), "")))
        End If

        Dim connection As SqlConnection = New SqlConnection()
        Dim connectionRef As SqlConnection = connection
        connectionRef.ConnectionString = StringTable.GetString(267344) & DecodeValue(EmbeddedResources.ReadInt32(216680), FilterValueOne) & StringTable.GetString(267558) & DecodeValue(EmbeddedResources.ReadInt32(216692), FilterValueTwo) & StringTable.GetString(267579)

        Dim command As SqlCommand = New SqlCommand()
        command.Connection = connection

        Try
            ' Both query texts share the same middle and end pieces and differ only in their
            ' opening part.
            If (mode = EmbeddedResources.ReadInt32(216700)) Then

                command.CommandText = StringTable.GetString(271575) & "@source" & StringTable.GetString(271634) & "@code" & StringTable.GetString(22308)
            ElseIf (mode = EmbeddedResources.ReadInt32(216728)) Then
                command.CommandText = StringTable.GetString(271663) & "@source" & StringTable.GetString(271634) & "@code" & StringTable.GetString(22308)
            End If
            command.Parameters.AddWithValue("@source", source)
            command.Parameters.AddWithValue("@code", code)

            connection.Open()
            Dim reader As SqlDataReader = command.ExecuteReader()
            ' Only the first row is read; any later rows are ignored.
            Dim hasRow As Boolean = reader.Read()

            ' A value is returned only when a row exists and the check on its column holds;
            ' otherwise a fixed fallback text is used.
            If (hasRow AndAlso Marker018.Invoke(reader(StringTable.GetString(270288)), EmbeddedResources.ReadInt32(216756), EmbeddedResources.ReadInt32(216760) <> 0)) Then
                result = CStr(Marker102.Invoke(reader(StringTable.GetString(270288)), StringTable.GetString(271726)))
            Else
                result = StringTable.GetString(271759)
            End If

            connection.Close()

        Catch ex As System.Exception
            ' Any failure, including a failed connection or query, returns a separate stored text
            ' instead of the value.
            result = StringTable.GetString(271794)
            connection.Close()
        End Try

        Return result
    End Function

End Class
End Namespace
