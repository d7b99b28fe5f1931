' Stand-ins for the program's hidden string and number tables. The values are not part of
' these sources: every lookup answers String.Empty or zero, and no decoder is written.
Public NotInheritable Class StringTable
    Public Shared Function GetString(index As Integer) As String
        Return String.Empty
    End Function
End Class

' Stand-in: the hidden numbers are not part of these sources; every read answers zero.
Public NotInheritable Class EmbeddedResources
    Public Shared Function ReadInt32(index As Integer) As Integer
        Return 0
    End Function

    Public Shared Function ReadDouble(index As Integer) As Double
        Return 0
    End Function
End Class

' Stand-in: the hidden constants are not part of these sources; every value is zero.
Public NotInheritable Class ConstantTable
    Public Shared Function GetValue(index As Integer) As Object
        Return 0
    End Function
End Class
