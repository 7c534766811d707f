' Handles a pin button by toggling the pinned flag on its bound item.
Imports System.Windows.Controls
Imports System.Windows
Partial Public Class resources1
    Private Sub b_item_pin_click(sender As Object, e As RoutedEventArgs)

        Dim btn As Button = sender
        ' Buttons bound to any other type are ignored.
        If TypeOf (btn.DataContext) Is klase.LengthAreaObject Then
            Dim obj As klase.LengthAreaObject = btn.DataContext
            obj.pinned = Not obj.pinned 'toggle
        End If

    End Sub

End Class
