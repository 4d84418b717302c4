' Declares an empty class in the Crystal namespace.
Namespace Crystal
    Public Class CrystalAdapter

    End Class
End Namespace
