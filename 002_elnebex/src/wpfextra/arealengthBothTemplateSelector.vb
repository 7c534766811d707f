' Chooses one of three data templates for a list item from a number held in a string property. The
' three templates are set from outside, and selectTemplateNum alone decides which one
' SelectTemplate returns. The item and its container are not looked at.
Imports System.Windows
Imports System.Windows.Controls

Namespace wpfextra

Public Class arealengthBothTemplateSelector
    Inherits DataTemplateSelector
    Implements ComponentModel.INotifyPropertyChanged
    Private _areaTemplate As DataTemplate
    Private _legthTemplate As DataTemplate
    Private _bothTemplate As DataTemplate

    Public Property areaTemplate() As DataTemplate
        Get
            Return _areaTemplate
        End Get
        Set(ByVal value As DataTemplate)
            _areaTemplate = value
        End Set
    End Property

    Public Property lengthTemplate() As DataTemplate
        Get
            Return _legthTemplate
        End Get
        Set(ByVal value As DataTemplate)
            _legthTemplate = value
        End Set
    End Property

    Public Property bothTemplate() As DataTemplate
        Get
            Return _bothTemplate
        End Get
        Set(ByVal value As DataTemplate)
            _bothTemplate = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the choice as text; SelectTemplate reads the current value on every call, and nothing
    ''' here makes WPF call it again.
    ''' </summary>
    Private _selectTemplateNum As String
    Public Property selectTemplateNum As String
        Get
            Return _selectTemplateNum
        End Get
        Set(value As String)
            _selectTemplateNum = value
            OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs("showBothLengthArea"))
        End Set
    End Property

    Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As System.Windows.DependencyObject) As System.Windows.DataTemplate

        ' The string is compared with whole numbers, so "2" picks lengthTemplate and "3" picks
        ' areaTemplate, while "1" and every other numeric value give bothTemplate.
        Select Case selectTemplateNum

            Case 1
                Return Me.bothTemplate
            Case 2
                Return Me.lengthTemplate
            Case 3
                Return Me.areaTemplate
            Case Else
                Return Me.bothTemplate
        End Select

    End Function

    ''' <summary>
    ''' Raises PropertyChanged with whatever event args the caller builds, here the ones from the
    ''' selectTemplateNum setter.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class

End Namespace
