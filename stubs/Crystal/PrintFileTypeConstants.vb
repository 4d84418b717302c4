' Stand-in for the report library's print-file type constants (the report runtime is not
' available). Only the member ZenvoRio.Configuration names as a setting default is given.
Namespace Global.Crystal
    Public Enum PrintFileTypeConstants
        crptText = 2
    End Enum
End Namespace
