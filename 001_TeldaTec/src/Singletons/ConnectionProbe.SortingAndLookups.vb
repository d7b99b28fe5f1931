' Reorders a list of strings by an integer taken from each item, and looks up values in two string
' tables. SortList pulls a number from the tail of each entry, sorts those numbers, and rebuilds
' the list in that numeric order. FindValue and FindAlternateValue each scan a two-column table
' from their own getter and return the paired entry for the first row whose key column matches.
Option Strict Off
Option Explicit On
Imports System
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Web
Imports System.Text

Namespace Singletons
Partial Friend Class ConnectionProbe
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Function SortList(ByVal source As ArrayList) As ArrayList

        ' When the count equals this stored value, the same ArrayList instance is handed back
        ' unchanged rather than a new one.
        If source.Count = EmbeddedResources.ReadInt32(197404) Then Return source

        Dim numbers As New ArrayList

        Dim sorted As New ArrayList

        sorted.Clear()

        Dim lastIndex As Int32 = source.Count - EmbeddedResources.ReadInt32(197408)

        For i As Int32 = EmbeddedResources.ReadInt32(197412) To lastIndex Step EmbeddedResources.ReadInt32(197444)
            ' The right-hand part of each item goes through SingletonHolder0703.Invoke twice, once
            ' per StringTable string, each time with an empty replacement string, and CInt
            ' converts the result, so an item whose text is not numeric afterwards throws here.
            Dim number As Int32 = CInt(SingletonHolder0703.Invoke(SingletonHolder0703.Invoke(Right(CStr(source(i)), EmbeddedResources.ReadInt32(197416)), StringTable.GetString(218082), "", EmbeddedResources.ReadInt32(197420), EmbeddedResources.ReadInt32(197424), EmbeddedResources.ReadInt32(197428)), StringTable.GetString(139200), "", EmbeddedResources.ReadInt32(197432), EmbeddedResources.ReadInt32(197436), EmbeddedResources.ReadInt32(197440)))

            numbers.Add(number)
        Next

        numbers.Sort()

        Dim lastNumber As Int32 = numbers.Count - EmbeddedResources.ReadInt32(197448)

        ' Output order follows the sorted numbers: for each number, every source item whose text
        ' contains the marker plus that number is appended. A number that appears twice, or an
        ' item that matches several numbers, adds that item more than once.
        For j As Int32 = EmbeddedResources.ReadInt32(197452) To lastNumber Step EmbeddedResources.ReadInt32(197480)
            Dim lastItem As Int32 = source.Count - EmbeddedResources.ReadInt32(197456)

            For i As Int32 = EmbeddedResources.ReadInt32(197460) To lastItem Step EmbeddedResources.ReadInt32(197476)
                If Trim(SingletonHolder0703.Invoke(CStr(source(i)), StringTable.GetString(218082), "", EmbeddedResources.ReadInt32(197464), EmbeddedResources.ReadInt32(197468), EmbeddedResources.ReadInt32(197472))).Contains(StringTable.GetString(139200) & CStr(numbers(j))) Then
                    sorted.Add(source(i))
                End If
            Next
        Next

        Return sorted
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Function FindValue(ByVal key As String) As String
        Dim result As String = ""
        Dim table(,) As String
        table = GetValueTable()
        Dim upper As Int32 = table.GetLength(EmbeddedResources.ReadInt32(197484)) - EmbeddedResources.ReadInt32(197488)
        For i As Int32 = EmbeddedResources.ReadInt32(197492) To upper Step EmbeddedResources.ReadInt32(197512)
            ' The Boolean built from the stored value sets String.Compare's ignoreCase argument,
            ' and its result is checked against another stored value.
            If String.Compare(table(i, EmbeddedResources.ReadInt32(197496)), key, EmbeddedResources.ReadInt32(197500) <> 0) = EmbeddedResources.ReadInt32(197504) Then
                'found
                result = table(i, EmbeddedResources.ReadInt32(197508))
                ' Only the first matching row counts; later rows with the same key are ignored.
                Exit For
            End If
        Next i
        ' Comes back as an empty string when no row matches.
        Return result

    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Function FindAlternateValue(ByVal key As String) As String
        Dim result As String = ""
        Dim table(,) As String
        table = GetAlternateValueTable()
        Dim upper As Int32 = table.GetLength(EmbeddedResources.ReadInt32(197516)) - EmbeddedResources.ReadInt32(197520)
        For i As Int32 = EmbeddedResources.ReadInt32(197524) To upper Step EmbeddedResources.ReadInt32(197544)
            ' Same matching and first-match rule as FindValue, but it uses GetAlternateValueTable.
            If String.Compare(table(i, EmbeddedResources.ReadInt32(197528)), key, EmbeddedResources.ReadInt32(197532) <> 0) = EmbeddedResources.ReadInt32(197536) Then
                'found
                result = table(i, EmbeddedResources.ReadInt32(197540))
                Exit For
            End If
        Next i
        Return result

    End Function

End Class
End Namespace
