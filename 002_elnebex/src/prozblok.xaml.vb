' Button handlers that forward clicks to the active data object's block-name and attribute
' routines.
Imports System.Windows.Controls
Imports System.Windows


Public Class prozblok
    ''' <summary>
    ''' Reads block names first, then starts the pick, in that order.
    ''' </summary>
    Public Sub Bclick() Handles btnPick.Click
        business.apprun.mydata1.activeData.getBlockNames()
        business.apprun.mydata1.activeData.blockNamePick()
    End Sub
    Public Sub brefresh() Handles btnRefresh.Click
        business.apprun.mydata1.activeData.getBlockNames()
    End Sub
    Public Sub populate() Handles btnPopulate.Click
        business.apprun.mydata1.activeData.getNewBlockAttributesName()
    End Sub
End Class
