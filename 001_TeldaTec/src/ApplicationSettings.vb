Imports Microsoft.VisualBasic.MyServices

''' <summary>
''' Where the program keeps its settings: the registry values under its key (Store), and the
''' VB settings store under its name (AppName).
''' </summary>
Friend NotInheritable Class ApplicationSettings
    Friend Shared ReadOnly Property Current As New ApplicationSettings
    Friend Shared ReadOnly Property AppName As String = GetType(ApplicationSettings).Assembly.GetName().Name

    Friend ReadOnly Property Store As RegistryProxy = My.Computer.Registry

    Friend Function Open() As ApplicationSettings
        Return Me
    End Function

    Friend Function ReadValue(keyName As String, valueName As String, defaultValue As Object) As Object
        Return Store.GetValue(keyName, valueName, defaultValue)
    End Function
End Class
