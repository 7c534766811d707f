' Holds the shared default name used for the application's Xrecords.
Namespace acklase
Public Class thisAcApp
    Public Shared xrecAppName As String = "elnebexO"

End Class
End Namespace
