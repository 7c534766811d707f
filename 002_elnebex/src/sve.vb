''' <summary>
''' The add-in's one application and its palette, reached from every layer. The entry point sets ap
''' before ap.show(); show sets pal.
''' </summary>
Public Module sve
    Public ap As aplikacija_dll.aplikacija
    Public pal As aplikacija_dll.paleta1
End Module
