' WPF code-behind for a panel that lists LengthAreaObject items in lista1 and forwards button
' clicks and routed commands to mydata1.activeData, which copies, zooms, exports or inserts them.
' Item state is changed directly on the bound objects: pinned, name and isSelectedinList. The
' cumulative button relies on the counter and flags that activeData and this class share. btnRstCC
' sets _dirtyIgnoreClick, and the next bcumulative click then consumes that flag instead of
' acting. Formula radio buttons select or create entries in mydata1.mathformulasettings, which
' recalcSave persists.
Imports System.Windows
Imports System.Windows.Controls
Imports elnebex.business
Imports elnebex.business.apprun
Imports elnebex.business.mydataholder1
Imports elnebex.klase
Imports elnebex.htb


Public Class proz1
    ''' <summary>
    ''' cummulative doubleClick employs SingleClick code, this avoids execution for DblCllick 
    ''' and prohibits change of the fist result component
    ''' </summary>
    ''' <remarks></remarks>
    Private _dirtyIgnoreClick As Boolean = False

    
    
    Sub initRadioButtons()
    End Sub
    ''' <summary>
    ''' Gives every selected item the text in textTag as its name. With nothing selected, no item
    ''' changes.
    ''' </summary>
    Private Sub tag_objects(sender As Object, e As RoutedEventArgs) Handles btag.Click
        For Each item As LengthAreaObject In Me.lista1.SelectedItems
            item.name = textTag.Text
        Next
    End Sub
    ''' <summary>
    ''' With no selection, every item in the list is pinned. Otherwise only the selected items are,
    ''' so selecting 2 of 5 pins just those 2.
    ''' </summary>
    Private Sub bpin_click(sender As Object, e As RoutedEventArgs) Handles bpin.Click
        If lista1.SelectedItems.Count = 0 Then
            For Each item As LengthAreaObject In lista1.Items

                item.pinned = True

            Next
        Else
            For Each item As LengthAreaObject In lista1.SelectedItems

                item.pinned = True

            Next
        End If
    End Sub
    ''' <summary>
    ''' Mirrors bpin_click: clears pinned on all items when nothing is selected, otherwise only on
    ''' the selected ones.
    ''' </summary>
    Private Sub bunpin_click(sender As Object, e As RoutedEventArgs) Handles bupin.Click
        If lista1.SelectedItems.Count = 0 Then
            For Each item As LengthAreaObject In lista1.Items

                item.pinned = False

            Next
        Else
            For Each item As LengthAreaObject In lista1.SelectedItems

                item.pinned = False

            Next
        End If
    End Sub
    Private Sub bselall_click(sender As Object, e As RoutedEventArgs) Handles bselall.Click
        ' WPF's SelectAll throws when the list is in Single selection mode, so that mode is
        ' skipped.
        If Not lista1.SelectionMode = Controls.SelectionMode.Single Then lista1.SelectAll()
    End Sub

    Private Sub bunselall_click(sender As Object, e As RoutedEventArgs) Handles bselnone.Click
        lista1.UnselectAll()
    End Sub
    Private Sub bcopy_Click(sender As Object, e As RoutedEventArgs) Handles bcopy.Click
        apprun.mydata1.activeData.copytoClipboard()
    End Sub
    Private Sub bzoomall_Click(sender As Object, e As RoutedEventArgs) Handles bzoomall.Click
        apprun.mydata1.activeData.zoomto()
    End Sub
    Private Sub toTable_click(sender As Object, e As RoutedEventArgs) Handles btable.Click
        ' The button stays disabled while insertTable runs and is re-enabled only if it returns
        ' True. A False result leaves the button disabled.
        btable.IsEnabled = False
        btable.IsEnabled = apprun.mydata1.activeData.insertTable()
    End Sub

    Private Sub export_click(sender As Object, e As RoutedEventArgs) Handles bexport.Click
        apprun.mydata1.activeData.export()
    End Sub
    
    Private Sub binsert_click(sender As Object, e As RoutedEventArgs) Handles binsert.Click
        ' Same disable-then-restore pattern as the table button, driven by insertText's return
        ' value.
        binsert.IsEnabled = False
        binsert.IsEnabled = apprun.mydata1.activeData.insertText()
    End Sub
    
    Private Sub binsertblock_click(sender As Object, e As RoutedEventArgs) Handles binsertblock.Click
        ' Same pattern again, with the button's enabled state taken from
        ' recalcAllAndInsertAsBlock.
        binsertblock.IsEnabled = False
        binsertblock.IsEnabled = apprun.mydata1.activeData.recalcAllAndInsertAsBlock()
    End Sub
    
    ''' <summary>
    ''' Bound only to Checked, so unchecking the box does not trigger a recalculation.
    ''' </summary>
    Private Sub chk_showfx_click(sender As Object, e As RoutedEventArgs) Handles chk_showfx.Checked
        mydata1.activeData.calcCum()
    End Sub
    Private Sub btnCum_click(sender As Object, e As RoutedEventArgs) Handles bcumulative.Click
        'ignore click because of doubleclick
        If _dirtyIgnoreClick Then
            _dirtyIgnoreClick = False
            Exit Sub
        End If

        ' VB checks integer overflow, so incrementing at Int32.MaxValue would throw. The counter
        ' wraps to 0 first and then becomes 1.
        If mydata1.activeData.clickCountCumulative = Int32.MaxValue Then mydata1.activeData.clickCountCumulative = 0
        bcumulative.IsEnabled = False
        Dim bret As Boolean = False
        ' The app-wide double-click setting picks what happens to activeData.cumulative. For Case
        ' Else, bret stays False, so the button remains disabled.
        Select Case mydata1.appSettings.defaultItemDoubleclick
            Case doubleClickItemAction.Copy
                bret = True 'copy has no e.handled=true for routedeventarg e (keeps focus on UI item)
                mydata1.activeData.copytoClipboard(mydata1.activeData.cumulative)
            Case doubleClickItemAction.Zoom
                bret = mydata1.activeData.zoomto()
            Case doubleClickItemAction.Block
                bret = mydata1.activeData.recalcAllAndInsertAsBlock(mydata1.activeData.cumulative)
            Case doubleClickItemAction.Text
                bret = mydata1.activeData.insertTextToPosition(mydata1.activeData.cumulative)
            Case Else
        End Select
        ' The count rises even when the chosen action returned False, and recalcValues then
        ' refreshes the displayed values from the new count.
        mydata1.activeData.clickCountCumulative += 1
        mydata1.activeData.recalcValues()
        bcumulative.IsEnabled = bret
    End Sub

    ''' <summary>
    ''' Zeros the cumulative click count and arms _dirtyIgnoreClick, so the next bcumulative click
    ''' handler exits without acting.
    ''' </summary>
    Private Sub btnRstCC_click(sender As Object, e As RoutedEventArgs) Handles btnRstCC.Click
        mydata1.activeData.clickCountCumulative = 0
        _dirtyIgnoreClick = True
        mydata1.activeData.recalcValues()
    End Sub
    ''' <summary>
    ''' Copies the list's selection change onto each item's isSelectedinList before calcCum runs, so
    ''' the cumulative result reflects the new selection.
    ''' </summary>
    Private Sub listselection_changed(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lista1.SelectionChanged
        For Each item As LengthAreaObject In e.AddedItems
            item.isSelectedinList = True
        Next
        For Each item As LengthAreaObject In e.RemovedItems
            item.isSelectedinList = False
        Next
        mydata1.activeData.calcCum()
    End Sub

    ''' <summary>
    ''' The RadioButton's Tag holds a 1-based formula index. Integer.Parse throws if the tag is not
    ''' numeric.
    ''' </summary>
    Sub radioClick(sender As Object, e As RoutedEventArgs)
        If sender.[GetType]() Is GetType(RadioButton) Then
            Dim buttonIndex = Integer.Parse(DirectCast(sender, RadioButton).Tag.ToString())

            ' Missing entries are padded with placeholder formulas named by position. With 2
            ' entries and Tag "4", this adds fn.3 and fn.4 and then selects list index 3, which is
            ' fn.4.
            If mydata1.mathformulasettings.listmathSingleF.Count < buttonIndex Then
                For j = mydata1.mathformulasettings.listmathSingleF.Count + 1 To buttonIndex
                    mydata1.mathformulasettings.listmathSingleF.Add(New mathSingleF With {.name = "fn." & j})
                Next
            End If
            mydata1.mathformulasettings.selectedmathSingleF = mydata1.mathformulasettings.listmathSingleF(buttonIndex - 1)
        End If
    End Sub

    ''' <summary>
    ''' Values are recalculated before the formula settings are saved.
    ''' </summary>
    Sub recalcSave()
        apprun.recalcCurValues()
        saveF()
    End Sub
    Sub saveF()
        mydata1.mathformulasettings.saveSettings()
    End Sub
    ''' <summary>
    ''' A copy raised on the panel itself copies the active data as a whole. One raised on a
    ''' ListViewItem copies only that row's LengthAreaObject, and any other source does nothing.
    ''' </summary>
    Private Sub copyCommandBinding_Executed(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf e.OriginalSource Is proz1 Then
            mydata1.activeData.copytoClipboard()
        ElseIf TypeOf e.OriginalSource Is Controls.ListViewItem Then
            Dim itemObject = DirectCast(e.OriginalSource, Controls.ListViewItem)
            If TypeOf itemObject.DataContext Is LengthAreaObject Then
                Dim item = CType(itemObject.DataContext, LengthAreaObject)
                mydata1.activeData.copytoClipboard(item)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A source that is a Border runs the configured double-click action on its item. A source that
    ''' is a ListViewItem always zooms, whatever the setting.
    ''' </summary>
    Private Sub zoomCommandBinding_Executed(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)
        Dim item As LengthAreaObject
        If TypeOf e.OriginalSource Is Controls.Border Then
            Dim itemObject = DirectCast(e.OriginalSource, Controls.Border)
            If TypeOf itemObject.DataContext Is LengthAreaObject Then
                item = CType(itemObject.DataContext, LengthAreaObject)
                Select Case mydata1.appSettings.defaultItemDoubleclick
                    Case doubleClickItemAction.Copy
                        mydata1.activeData.copytoClipboard(item)
                    Case doubleClickItemAction.Zoom
                        mydata1.activeData.zoomto(item)
                    Case doubleClickItemAction.Block
                        mydata1.activeData.recalcAllAndInsertAsBlock(item)
                    Case doubleClickItemAction.Text
                        mydata1.activeData.insertText(item)
                End Select
            End If
        ElseIf TypeOf e.OriginalSource Is Controls.ListViewItem Then
            Dim itemObject = DirectCast(e.OriginalSource, Controls.ListViewItem)
            If TypeOf itemObject.DataContext Is LengthAreaObject Then
                item = CType(itemObject.DataContext, LengthAreaObject)
                mydata1.activeData.zoomto(item)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Open command is reused to pin the item of the row it was raised on.
    ''' </summary>
    Private Sub openCommandBinding_Executed(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf e.OriginalSource Is Controls.ListViewItem Then
            Dim itemObject = DirectCast(e.OriginalSource, Controls.ListViewItem)
            If TypeOf itemObject.DataContext Is LengthAreaObject Then
                Dim item = CType(itemObject.DataContext, LengthAreaObject)
                item.pinned = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Close command unpins the row's item, mirroring openCommandBinding_Executed.
    ''' </summary>
    Private Sub closeCommandBinding_Executed(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf e.OriginalSource Is Controls.ListViewItem Then
            Dim itemObject = DirectCast(e.OriginalSource, Controls.ListViewItem)
            If TypeOf itemObject.DataContext Is LengthAreaObject Then
                Dim item = CType(itemObject.DataContext, LengthAreaObject)
                item.pinned = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Print command inserts the row's item as text rather than printing it.
    ''' </summary>
    Private Sub printCommandBinding_Executed(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf e.OriginalSource Is Controls.ListViewItem Then
            Dim itemObject = DirectCast(e.OriginalSource, Controls.ListViewItem)
            If TypeOf itemObject.DataContext Is LengthAreaObject Then
                Dim item = CType(itemObject.DataContext, LengthAreaObject)
                mydata1.activeData.insertText(item)
            End If
        End If
    End Sub


End Class
