' Wraps a string-to-number dictionary and compares instances by their keys alone: two are equal
' when both key sequences match in enumeration order, whatever the values.
Namespace klase
Public Class dictOfVars
    Implements System.IEquatable(Of dictOfVars)


    Private _dic As Dictionary(Of String, Double)
    Public Property vars As Dictionary(Of String, Double)
        Get
            Return _dic
        End Get
        Set(ByVal value As Dictionary(Of String, Double))
            _dic = value
        End Set
    End Property

    Public Overloads Function Equals(ByVal other As dictOfVars) As Boolean Implements System.IEquatable(Of dictOfVars).Equals
        If vars.Keys.SequenceEqual(other.vars.Keys) Then


            Return True
        End If

        Return False
    End Function
End Class
End Namespace
