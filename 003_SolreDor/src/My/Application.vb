' Declares the My.Application class with no members of its own.
Namespace My
    Class Application

    End Class
End Namespace
