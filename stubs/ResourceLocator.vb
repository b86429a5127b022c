''' <summary>
''' Stand-in for the store of this program's hidden strings, which its source does not hold.
''' It decodes nothing and returns Nothing for every id, so each call that needs one of these
''' strings fails at once and logs it, instead of reaching another host.
''' </summary>
Friend NotInheritable Class ResourceLocator
    Friend Shared Function bf(id As Integer) As String
        Return Nothing
    End Function
End Class
