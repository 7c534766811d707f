Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' Where the host starts the add-in: loading it makes the application, and the command shows its
''' palette (again, after the user closed it).
''' </summary>
Public Class elnebexApp
    Implements IExtensionApplication

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        sve.ap = New aplikacija_dll.aplikacija
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
    End Sub

    <CommandMethod("ELNEBEX")>
    Public Shared Sub showPalette()
        sve.ap.show()
    End Sub
End Class
