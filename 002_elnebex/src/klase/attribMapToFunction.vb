' Holds one attribute-to-function mapping row: the attribute name, whether it is dynamic or
' checked, and the chosen formula both as an index and as a mathSingleF object. No property raises
' change notifications, so bound views see only the values present when they read them.
Imports elnebex.business
Namespace klase
Public Class attribMapToFunction
    Private _isDynamic As Boolean
    Private _attribName As String
    Private _indexOfFunction As Integer
    ''' <summary>
    ''' Typed Object rather than Boolean; the constructor starts it as a boxed False.
    ''' </summary>
    Private _isChecked As Object

    Public Sub New()
        isDynamic = False
        attribName = ""
        indexOfFunction = 0
        isChecked = False
        ' Starts with a fresh default mathSingleF (name "n/a", empty formula), so selectedItem is
        ' not Nothing right after construction.
        selectedItem = New mathSingleF
    End Sub
    Public Property isDynamic As Boolean
        Get
            Return _isDynamic
        End Get
        Set(ByVal value As Boolean)
            _isDynamic = value
        End Set
    End Property
    Public Property attribName As String
        Get
            Return _attribName
        End Get
        Set(ByVal value As String)
            _attribName = value
        End Set
    End Property
    Public Property indexOfFunction As Integer
        Get
            Return _indexOfFunction
        End Get
        Set(ByVal value As Integer)
            _indexOfFunction = value
        End Set
    End Property
    Public Property isChecked As Object
        Get
            Return _isChecked
        End Get
        Set(ByVal value As Object)

            _isChecked = value
        End Set
    End Property
    Private _selectedItem As mathSingleF
    Public Property selectedItem As mathSingleF
        Get
            Return _selectedItem
        End Get
        Set(ByVal value As mathSingleF)

            _selectedItem = value
        End Set
    End Property
End Class
End Namespace
