' WPF user control whose reset button replaces the settings held by mydata1.appSettings with a
' newly constructed settings1 object.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports elnebex.business.apprun
Imports elnebex.business
Imports elnebex.klase

Partial Public Class proz2 : Inherits UserControl
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub b_reset_Click(sender As Object, e As RoutedEventArgs) Handles b_reset.Click
        ' A new object is assigned here, so any code still holding the previous settings reference
        ' keeps seeing the old values.
        mydata1.appSettings = New settings1()
    End Sub
End Class
