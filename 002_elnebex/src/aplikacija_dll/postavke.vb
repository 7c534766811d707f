' Holds the palette name and GUID. Setting isFree to a true value switches both to the student
' variants, and setting it back to false does not restore them.
Namespace aplikacija_dll
Public Class postavke
    Public nas_objekt_promjenjen As Boolean


    Public reg_ime_aplikacije As String = "Elnebex 3.2"

    Public myguidPAL As New Guid("{2B0F78A6-5DCB-4F51-B52E-B45F3BF7289F}")


    Private _isFree As Boolean = False
    Public Property isFree As Object
        Get
            Return _isFree
        End Get
        Set(value As Object)
            _isFree = value
            If _isFree Then
                reg_ime_aplikacije = "Elnebex 3.2 (student)"
                myguidPAL = New Guid("{C5DDCFD3-106F-43D2-902F-2189F5E63AAA}")
            End If
        End Set
    End Property

End Class
End Namespace
