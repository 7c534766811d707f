' Flag values, actions and a change-notification contract for tracking drawing objects by
' ObjectId.
Namespace acklase
''' <summary>
''' Each value is a distinct bit, so several can be combined with Or and tested with And.
''' </summary>
Public Enum isRequesting
    requestWrite = 1 '00001
    requestUpdateAndRead = 2 '00010
    requestUIreset = 4  '00100
    requestGoodbye = 8  '01000
    hasAcModifiedObjects = 16 '10000
    hasNETModifiedObjects = 32 '100000


End Enum
Public Enum oidAction
    isErased = 1
    isUnErased = 2
    isModified = 3
    isXrecModified = 4
End Enum
Public Interface trackedList
    Event hasBeenAcModified()
    Property hasAcModifiedObjects As Boolean
    Sub ifcontainsDoAction(ByVal oids As IEnumerable(Of Autodesk.AutoCAD.DatabaseServices.ObjectId), ByVal action As oidAction)
End Interface
End Namespace
