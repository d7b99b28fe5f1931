Imports System.Globalization
Imports Newtonsoft.Json.Linq

Namespace TeldaTec

    ''' <summary>
    ''' The JSON helpers the requests, providers and card terminals call: one name each.
    ''' </summary>
    Friend Module JsonTools

        ''' <summary>
        ''' A property written with no content (New JProperty("x")) holds an empty array; it is
        ''' meant to carry no value, so it goes out as null. Nested objects are adjusted the same way.
        ''' </summary>
        Friend Sub AdjustJsonValues(ByVal item As JObject)
            For Each prop As JProperty In item.Properties()
                If prop.Value.Type = JTokenType.Array AndAlso Not prop.Value.HasValues Then
                    prop.Value = JValue.CreateNull()
                ElseIf prop.Value.Type = JTokenType.Object Then
                    AdjustJsonValues(CType(prop.Value, JObject))
                ElseIf prop.Value.Type = JTokenType.Array Then
                    For Each element As JObject In prop.Value.Children(Of JObject)()
                        AdjustJsonValues(element)
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds every value under the token to values, keyed by its path: names joined with ".",
        ''' array items by their index. A top-level property keeps its plain name.
        ''' </summary>
        Friend Sub FlattenJson(ByVal token As JToken, ByVal prefix As String, ByVal values As Dictionary(Of String, String))
            Select Case token.Type
                Case JTokenType.Object
                    For Each prop As JProperty In token.Children(Of JProperty)()
                        FlattenJson(prop.Value, JoinKey(prefix, prop.Name), values)
                    Next
                Case JTokenType.Array
                    Dim index As Integer = 0
                    For Each value As JToken In token.Children()
                        FlattenJson(value, JoinKey(prefix, CStr(index)), values)
                        index += 1
                    Next
                Case Else
                    values.Add(prefix, CType(token, JValue).ToString(CultureInfo.InvariantCulture))
            End Select
        End Sub

        Private Function JoinKey(ByVal prefix As String, ByVal name As String) As String
            If String.IsNullOrEmpty(prefix) Then Return name
            Return prefix & "." & name
        End Function

    End Module

End Namespace
