' The context of the editor: the page being edited.
Friend NotInheritable Class EditorContext
    Friend NotInheritable Class Session
        Friend Shared ReadOnly Property Current As New Session
        Friend ReadOnly Property Page As New EditedPage
    End Class

    Friend NotInheritable Class EditedPage
        Friend Property Code As String = ""
    End Class
End Class
