Imports Newtonsoft.Json.Linq

' Framework calls that only the providers make through proxies, one Shared member each.

Friend NotInheritable Class SingletonHolder0192
    Friend Shared Function Invoke(text As String, value As String, compare As CompareMethod) As Integer
        Return InStr(text, value, compare)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0422
    Friend Shared Function Invoke(text As String, start As Integer) As String
        Return Mid(text, start)
    End Function
End Class
Friend NotInheritable Class SingletonHolder1332
    Friend Shared Function Invoke(str0 As String, str1 As String, str2 As String) As String
        Return String.Concat(str0, str1, str2)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0022
    Friend Shared Function [Call](dictionary As Dictionary(Of String, Double)) As Integer
        Return dictionary.Count
    End Function
End Class
Friend NotInheritable Class SingletonHolder0632
    Friend Shared Function [Call](dictionary As Dictionary(Of String, Double)) As Dictionary(Of String, Double).KeyCollection
        Return dictionary.Keys
    End Function
End Class
Friend NotInheritable Class Marker028
    Friend Shared Function [Call](dictionary As Dictionary(Of String, Double)) As Dictionary(Of String, Double).ValueCollection
        Return dictionary.Values
    End Function
End Class
Friend NotInheritable Class ObjectArrayHolder
    Friend Shared ReadOnly Values As Object() = {}
End Class
Friend NotInheritable Class SingletonHolder0823
    Friend Shared Function Invoke(name As String, content As Object()) As JProperty
        Return New JProperty(name, content)
    End Function
End Class
Friend NotInheritable Class SingletonHolder066
    Friend Shared Function Invoke(content As JProperty) As JObject
        Return New JObject(content)
    End Function
End Class
