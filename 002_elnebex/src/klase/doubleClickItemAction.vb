' Choices for what a double-click on a list item does.
Namespace klase
Public Enum doubleClickItemAction
    Zoom
    Copy
    Text
    Block
End Enum


End Namespace
