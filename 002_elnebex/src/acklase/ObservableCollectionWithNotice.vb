' A collection of change-notifying items that turns any property change in an item into one "net
' modified" signal. Add and Remove hook or unhook each item's PropertyChanged and write straight
' to the inner Items list. Because of that, a single Add or Remove raises no CollectionChanged
' event; only AddRange, RemoveRange and clearall tell listeners, by sending one Reset. An item can
' ask for that same Reset by raising PropertyChanged with the name "requestUIreset". Any other
' property name sets haveNetChangedObjects.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.GraphicsInterface
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Windows
Imports System.Collections.ObjectModel

Namespace acklase
Public Class ObservableCollectionWithNotice(Of T As INotifyPropertyChanged)
    Inherits ObservableCollection(Of T)

    ''' <summary>
    ''' Raised only when haveNetChangedObjects goes from False to True, so it fires once until a
    ''' caller sets the flag back to False.
    ''' </summary>
    Event haveBeenNetModified()

    ' koristim object da pobjegnem od error-a za inicijalizaciju generickog tipa
    Private _haveNetModifiedObjects
    ''' <summary>
    ''' The backing field starts unset and reads as False, so the first True assigned raises the
    ''' event. Assigning True again while it is already True raises nothing.
    ''' </summary>
    Property haveNetChangedObjects() As Boolean
        Get
            Return _haveNetModifiedObjects
        End Get

        Set(value As Boolean)
            Dim old As Boolean
            old = _haveNetModifiedObjects
            _haveNetModifiedObjects = value

            If value = True And old = False Then RaiseEvent haveBeenNetModified()

        End Set
    End Property

    ''' <summary>
    ''' Shadows the base Add and writes to Items, so no CollectionChanged is raised here. A Nothing
    ''' item is skipped without error.
    ''' </summary>
    Overloads Sub Add(ByVal Item As T)
        If Item Is Nothing Then Exit Sub
        AddHandler Item.PropertyChanged, AddressOf ContainedElementChanged
        Items.Add(Item)
    End Sub

    ''' <summary>
    ''' An empty list returns before the Reset is sent. Otherwise items are added one by one and a
    ''' single Reset follows.
    ''' </summary>
    Overloads Sub AddRange(items As Generic.List(Of T))
        If items.Count <= 0 Then Exit Sub
        For Each item As T In items.ToList
            Add(item)
        Next
        UI_reset()
    End Sub

    Overloads Sub Remove(ByVal Item As T)
        If Item Is Nothing Then Exit Sub
        RemoveHandler Item.PropertyChanged, AddressOf ContainedElementChanged
        Items.Remove(Item)
    End Sub

    ''' <summary>
    ''' The loop runs over a ToList copy, so removing from the collection while looping is allowed
    ''' even when the list passed in is the collection's own Items.
    ''' </summary>
    Overloads Sub RemoveRange(items As Generic.List(Of T))
        If items.Count <= 0 Then Exit Sub
        For Each item As T In items.ToList
            Remove(item)
        Next
        UI_reset()
    End Sub

    ''' <summary>
    ''' Passes the collection's own Items, relying on the copy made in RemoveRange. An already empty
    ''' collection sends no Reset.
    ''' </summary>
    Sub clearall()
        RemoveRange(Items)
    End Sub

    Private Sub ContainedElementChanged(sender_o As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            ' This name is a signal, not a data change: it triggers a Reset and does not mark the
            ' collection as modified.
            Case "requestUIreset"
                UI_reset()
                Exit Sub
        End Select

        haveNetChangedObjects = True

    End Sub

    ''' <summary>
    ''' Goes to the base notifier directly, so the event reaches listeners even though Items was
    ''' changed without notifications.
    ''' </summary>
    Sub UI_reset()
        MyBase.OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

    Protected Overrides Sub OnCollectionChanged(e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        MyBase.OnCollectionChanged(e)
    End Sub

End Class
End Namespace
