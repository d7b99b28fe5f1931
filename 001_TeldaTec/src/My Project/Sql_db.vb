Namespace My.Resources
    ' Stand-in for the program's hidden SQL texts. The texts are not part of these sources: every
    ' one answers String.Empty, and no decoder is written.
    Friend NotInheritable Class Sql_db
        ''' <summary>
        ''' Each text is a Shared ReadOnly auto-property, set once when the class is first used and
        ''' never reassigned, so every caller reads the same value for the whole life of the
        ''' process.
        ''' </summary>
        Friend Shared ReadOnly Property s1031 As String = String.Empty
        Friend Shared ReadOnly Property s14273 As String = String.Empty
        Friend Shared ReadOnly Property s14329 As String = String.Empty
        Friend Shared ReadOnly Property s19180 As String = String.Empty
        Friend Shared ReadOnly Property s19424 As String = String.Empty
        Friend Shared ReadOnly Property s19455 As String = String.Empty
        Friend Shared ReadOnly Property s19492 As String = String.Empty
        Friend Shared ReadOnly Property s19523 As String = String.Empty
        Friend Shared ReadOnly Property s19568 As String = String.Empty
        Friend Shared ReadOnly Property s19589 As String = String.Empty
        Friend Shared ReadOnly Property s19602 As String = String.Empty
        Friend Shared ReadOnly Property s19621 As String = String.Empty
        Friend Shared ReadOnly Property s19644 As String = String.Empty
        Friend Shared ReadOnly Property s19685 As String = String.Empty
        Friend Shared ReadOnly Property s19730 As String = String.Empty
        Friend Shared ReadOnly Property s19767 As String = String.Empty
        Friend Shared ReadOnly Property s19802 As String = String.Empty
        ''' <summary>
        ''' The properties are ordered by name as text, not by number, which is why s8611 comes
        ''' after s20440; keep that order when adding a text so the list stays easy to search.
        ''' </summary>
        Friend Shared ReadOnly Property s19811 As String = String.Empty
        Friend Shared ReadOnly Property s19928 As String = String.Empty
        Friend Shared ReadOnly Property s19955 As String = String.Empty
        Friend Shared ReadOnly Property s19996 As String = String.Empty
        Friend Shared ReadOnly Property s20031 As String = String.Empty
        Friend Shared ReadOnly Property s20066 As String = String.Empty
        Friend Shared ReadOnly Property s20115 As String = String.Empty
        Friend Shared ReadOnly Property s20128 As String = String.Empty
        Friend Shared ReadOnly Property s20253 As String = String.Empty
        Friend Shared ReadOnly Property s20280 As String = String.Empty
        Friend Shared ReadOnly Property s20321 As String = String.Empty
        Friend Shared ReadOnly Property s20356 As String = String.Empty
        Friend Shared ReadOnly Property s20391 As String = String.Empty
        Friend Shared ReadOnly Property s20440 As String = String.Empty
        ''' <summary>
        ''' Friend scope limits these texts to this assembly, so code in other assemblies cannot
        ''' read them directly.
        ''' </summary>
        Friend Shared ReadOnly Property s8611 As String = String.Empty
        Friend Shared ReadOnly Property s8614 As String = String.Empty
        Friend Shared ReadOnly Property s8691 As String = String.Empty
        Friend Shared ReadOnly Property s8694 As String = String.Empty
        Friend Shared ReadOnly Property s8797 As String = String.Empty
        ''' <summary>
        ''' A new text needs only one more line of this same form; no other member of the class
        ''' refers to these properties or has to be updated.
        ''' </summary>
        Friend Shared ReadOnly Property s8800 As String = String.Empty
    End Class
End Namespace
