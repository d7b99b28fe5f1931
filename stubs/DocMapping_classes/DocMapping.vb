' Stand-in for the DocMapping_classes assembly, the provider's document mapping classes, which is
' not part of these sources. ProvCyvetor loads it from its own embedded resources (the library
' embeds this build under that name) and calls none of its members, so it holds only the class.
Namespace CyvetorREST.DocMapping_classes
    Public Class DocMapping
    End Class
End Namespace
