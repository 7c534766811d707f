' Value converters, a validation rule and a routed command used by WPF bindings to turn flags into
' visibility, font, color and selection-mode values. Several converters read the bound value as a
' Boolean and, when a converter parameter is given, AND it with Convert.ToBoolean of that
' parameter, so the parameter can switch an effect off but never on. Only isVisibleConverter
' supports converting back; every other ConvertBack throws. isNumValidator checks text by handing
' it to business.mathCalc.convertToNum and reporting any exception as the validation error.
Namespace wpfextra

''' <summary>
''' Maps a Boolean to Visible or Collapsed; Collapsed also frees the layout space, unlike Hidden.
''' </summary>
Public Class isVisibleConverter
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim isVisible As Boolean = value
        ' Example: value True with parameter "False" gives Collapsed; with parameter "True" or no
        ' parameter it gives Visible.
        If (parameter <> Nothing) Then
            Dim param As Boolean = System.Convert.ToBoolean(parameter)
            isVisible = isVisible And param
        End If

        If (isVisible = True) Then
            Return System.Windows.Visibility.Visible

        Else
            Return (System.Windows.Visibility.Collapsed)
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Visible converts back to True; Hidden and Collapsed both give False.
        If CType(value, Windows.Visibility) = Windows.Visibility.Visible Then
            Return True
        Else
            Return False
        End If

    End Function
End Class

''' <summary>
''' Shows content only when every bound value converts to True.
''' </summary>
Public Class isVisibleMultiConverter
    Implements System.Windows.Data.IMultiValueConverter

    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

        ' Starting at True makes an empty value list give Visible.
        Dim isVisible As Boolean = True

        For Each value In values
            ' AndAlso stops converting once a value is False, so later values are not passed to
            ' Convert.ToBoolean; for example {True, False, True} gives Collapsed.
            isVisible = isVisible AndAlso System.Convert.ToBoolean(value)
        Next

        If isVisible Then
            Return System.Windows.Visibility.Visible
        Else
            Return (System.Windows.Visibility.Collapsed)
        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class


''' <summary>
''' Returns a color name as a string: DarkRed when the flag is set, otherwise Black.
''' </summary>
Public Class isRedConverter
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim isRed As Boolean = value
        If (parameter <> Nothing) Then
            Dim param As Boolean = System.Convert.ToBoolean(parameter)
            isRed = isRed And param
        End If

        If (isRed = True) Then
            Return "DarkRed"
        Else
            Return "Black"
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' Returns a color string: the parameter when the value is True and the parameter is a String,
''' otherwise the fixed default.
''' </summary>
Public Class isColorToColor1
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim isColor As Boolean = value

        Dim backColor As String = "#FFC5E2FF"
        ' Example: value True with parameter "Red" returns "Red"; value False, or a non-string
        ' parameter, returns the default.
        If isColor = True Then
            If Not parameter Is Nothing Then
                If (TypeOf (parameter) Is String) Then

                    backColor = parameter.ToString
                End If
            End If
        End If

        Return (backColor)
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class


''' <summary>
''' Returns the font weight name Bold or Normal, with the same parameter rule as isVisibleConverter.
''' </summary>
Public Class isBoldConverter
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim isBold As Boolean = value
        If (parameter <> Nothing) Then
            Dim param As Boolean = System.Convert.ToBoolean(parameter)
            isBold = isBold And param
        End If

        If (isBold = True) Then
            Return "Bold"
        Else
            Return "Normal"
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
''' <summary>
''' Returns the font style name Italic or Normal, with the same parameter rule as
''' isVisibleConverter.
''' </summary>
Public Class isItalicConverter
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim isItalic As Boolean = value
        If (parameter <> Nothing) Then
            Dim param As Boolean = System.Convert.ToBoolean(parameter)
            isItalic = isItalic And param
        End If

        If (isItalic = True) Then
            Return "Italic"
        Else
            Return "Normal"
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
''' <summary>
''' Gives True for any non-null value and False for Nothing; one way only.
''' </summary>
Public Class NotNullConverter
    Implements System.Windows.Data.IValueConverter
#Region "IValueConverter Members"

    Function Convert(ByVal value As Object, _
                        ByVal targetType As Type, _
                        ByVal parameter As Object, _
                        ByVal culture As System.Globalization.CultureInfo) _
                        As Object Implements System.Windows.Data.IValueConverter.Convert
        Return value IsNot Nothing

    End Function

    Function ConvertBack(ByVal value As Object, _
                            ByVal targetType As Type, _
                            ByVal parameter As Object, _
                            ByVal culture As System.Globalization.CultureInfo) _
                            As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
#End Region
End Class

''' <summary>
''' Inverts a Boolean for one-way bindings.
''' </summary>
Public Class NotBoolConverter
    Implements System.Windows.Data.IValueConverter
#Region "IValueConverter Members"

    Function Convert(ByVal value As Object, _
                     ByVal targetType As Type, _
                     ByVal parameter As Object, _
                     ByVal culture As System.Globalization.CultureInfo) _
                     As Object Implements System.Windows.Data.IValueConverter.Convert
        ' IsNot compares Type objects by reference, so only a target of exactly Boolean passes;
        ' Nullable(Of Boolean) also throws here.
        If targetType IsNot GetType(Boolean) Then
            Throw New InvalidOperationException("The target must be a boolean")
        End If

        ' Convert.ToBoolean turns Nothing into False, so a null value yields True.
        Return Not System.Convert.ToBoolean(value)

    End Function

    Function ConvertBack(ByVal value As Object, _
                         ByVal targetType As Type, _
                         ByVal parameter As Object, _
                         ByVal culture As System.Globalization.CultureInfo) _
                         As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
#End Region
End Class

''' <summary>
''' Subtracts the converter parameter from the bound number, one way only.
''' </summary>
Public Class resizeConverter100
    Implements System.Windows.Data.IValueConverter
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotImplementedException
    End Function

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        ' CInt rounds to the nearest whole number before subtracting; for example value 250.6 with
        ' parameter "100" gives 251 - 100 = 151.
        Return CInt(value) - CInt(parameter)
    End Function

End Class

''' <summary>
''' Holds one shared RoutedCommand instance, so every user of DoStuff refers to the same command
''' object.
''' </summary>
NotInheritable Class CustomCommands
    Public Shared DoStuff As New System.Windows.Input.RoutedCommand()
End Class

''' <summary>
''' Chooses a list SelectionMode from a flag: True gives Extended, False gives Multiple.
''' </summary>
Public Class isExtended
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim extended As Boolean = value
        ' Any non-null parameter inverts the flag, so with a parameter True gives Multiple and
        ' False gives Extended.
        If parameter <> Nothing Then
            extended = Not extended
        End If
        If extended Then
            Return (System.Windows.Controls.SelectionMode.Extended)

        End If
        Return (System.Windows.Controls.SelectionMode.Multiple)

    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException

    End Function
End Class

''' <summary>
''' Accepts empty text or text that convertToNum parses without throwing; the number it returns is
''' discarded.
''' </summary>
Public Class isNumValidator
    Inherits System.Windows.Controls.ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult
        Try

            ' Length is bound late, so a value without it, or Nothing, throws here and is reported
            ' invalid through the Catch.
            If value.Length > 0 Then
                business.mathCalc.convertToNum(CStr(value))

            End If

        Catch ex As Exception
            ' The exception message becomes the validation error content, prefixed with "Error. ".
            Return New System.Windows.Controls.ValidationResult(False, "Error. " & ex.Message)
        End Try
        Return New System.Windows.Controls.ValidationResult(True, String.Empty)
    End Function
End Class

End Namespace
