Namespace acklase
''' <summary>
''' Kind of a listed object, which decides how its length and area are read. Zero means not yet
''' classified.
''' </summary>
Public Enum entClass
    curve = 1
    hatch = 2
    region = 3
    surface = 4
End Enum

''' <summary>
''' What a tracked object asks its list for. The number travels as the PropertyName of
''' PropertyChanged, which the list compares numerically.
''' </summary>
Public Enum RequestType
    Write = 1
    Read = 2
End Enum
End Namespace
