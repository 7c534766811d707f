' Holds the add-in's user preferences and its list of math formulas, and writes each to its own
' XML file beside the executing assembly through XmlSerializer. In settings1 and
' mathformulasettings, property setters store the value and raise PropertyChanged. Most settings1
' setters then save, while the selected-formula setter does not. Saving does nothing until
' loaded() has been called, so setters run while an instance is being filled, for example by
' XmlSerializer, never write the file. Setters that affect how numbers look also call
' apprun.recalcCurValues. delimitersCombo and culturesCombo supply drop-down choices to the Xceed
' property grid through IItemsSource.
Imports elnebex.helpers
Imports elnebex.helpers.insertToObject
Imports elnebex.business
Imports System.Xml.Serialization
Imports System.IO
Imports System.ComponentModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports System.Globalization
Namespace klase
''' <summary>
''' Offers two delimiter choices. Each item stores the bare character as its value and shows the
''' character with its name as the label.
''' </summary>
Public Class delimitersCombo
    Implements IItemsSource
    Public Function GetValues() As ItemCollection Implements IItemsSource.GetValues
        Dim items As New ItemCollection
        items.Add(",", ", <coma>")
        items.Add(";", "; <semicolon>")
        'Return the ItemCollection
        Return items
    End Function
End Class
Public Class culturesCombo
    Implements IItemsSource
    Public Function GetValues() As ItemCollection Implements IItemsSource.GetValues
        Dim items As New ItemCollection
        ' Lists only specific cultures such as en-US, not neutral ones such as en. The culture
        ' name is both the stored value and the label, matching the string that
        ' displaycultureUnits keeps.
        For Each culture As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
            items.Add(culture.Name, culture.Name)
        Next
        'Return the ItemCollection
        Return items
    End Function
End Class
''' <summary>
''' Persisted option set, edited in a property grid. Visible properties are grouped by their
''' Category and DisplayName attributes. Browsable(False) properties are hidden from the grid but
''' are still public read/write properties, so XmlSerializer writes them too.
''' </summary>
Public Class settings1
    Implements INotifyPropertyChanged
    Private _exportRoundValues As Boolean = True
    ''' <summary>
    ''' Holds a doubleClickItemAction value in an Integer field; the property below converts it in
    ''' both directions.
    ''' </summary>
    Private _defaultItemDoubleclick As Integer = doubleClickItemAction.Copy
    Private _selectmethod As System.Windows.Controls.SelectionMode = System.Windows.Controls.SelectionMode.Extended
    Private _rounding As System.MidpointRounding = MidpointRounding.ToEven
    Private _textRotationAndPosition As rotate2d = rotate2d.Aligned
    Private _cumulativeSumAsDisplayed As Boolean = False
    ''' <summary>
    ''' Gate for saveSettings. It stays False while the instance is being built or deserialized, so
    ''' setters that call saveSettings during that time do nothing.
    ''' </summary>
    Private _loaded As Boolean = False
    ''' <summary>
    ''' Call once the instance is fully populated. From then on every setter that calls saveSettings
    ''' rewrites the file.
    ''' </summary>
    Public Sub loaded()
        _loaded = True
    End Sub

    Public Sub saveSettings()
        If Not _loaded Then Return
        Try
            ' CodeBase is a URI string. Uri.LocalPath turns it into a file path, and
            ' GetDirectoryName keeps only its folder, so the settings file sits next to the
            ' assembly.
            Dim filename As String = Path.GetDirectoryName(New System.Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
            filename &= "\settings3.xml"
            ' Cleared before serializing, so any file written after loaded() records isFirstRun as
            ' False.
            isFirstRun = False
            ' FileMode.Create truncates an existing file, so each save replaces the whole document
            ' rather than appending to it.
            Using stream As New FileStream(filename, FileMode.Create)
                Using writer As New StreamWriter(stream)
                    Dim x As New XmlSerializer(GetType(settings1))
                    x.Serialize(writer, Me)
                    writer.Close()
                End Using
            End Using
        Catch ex As Exception
            ' Errors are reported in a message box and not rethrown, so a setter that triggers a
            ' failed save still finishes normally.
            MsgBox("Error writting settings: " & ex.Message, , "Elnebex")
        End Try
    End Sub
    ''' <summary>
    ''' Auto-property with no change notification and no save of its own. It reaches the file only
    ''' through the next save by another setter.
    ''' </summary>
    <Browsable(False)>
    Public Property isFirstRun As Boolean = True

    <Browsable(False)>
    Public Property defaultItemDoubleclick As doubleClickItemAction
        Get
            ' The enum is stored as an Integer field, so values convert both ways implicitly. The
            ' default is the field's initial Copy.
            Return _defaultItemDoubleclick
        End Get
        Set(value As doubleClickItemAction)
            _defaultItemDoubleclick = value
            OnPropertyChanged(New PropertyChangedEventArgs("defaultItemDoubleclick"))
            saveSettings()
        End Set
    End Property

    <Category("Items list")>
    <DisplayName("Selection mode")>
    <System.ComponentModel.Description("Defines how each click selects or deselects single item.")>
    Public Property selectmethod As System.Windows.Controls.SelectionMode
        Get
            Return _selectmethod
        End Get
        Set(value As System.Windows.Controls.SelectionMode)
            ' Same order as the other setters: store the field, notify bound views, then persist.
            _selectmethod = value
            OnPropertyChanged(New PropertyChangedEventArgs("selectmethod"))
            saveSettings()
        End Set
    End Property
    ''' <summary>
    ''' The getter is constant and the setter discards its value, so whatever a file contains, this
    ''' property reads back False.
    ''' </summary>
    <Obsolete("will always return false")>
    <Browsable(False)>
    Public Property useAllCandidates As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property
    <Category("Items list")>
    <DisplayName("Clear selection after insert")>
    <System.ComponentModel.Description("Clear AutoCAD selection after every inserting action.")>
    Public Property clearSelectionAfterAction As Boolean
        Get
            ' The backing field is typed Object and holds a boxed Boolean, so CBool converts it
            ' back. It starts as False.
            Return CBool(_clearSelectionAfterAction)
        End Get
        Set(value As Boolean)
            _clearSelectionAfterAction = value
            OnPropertyChanged(New PropertyChangedEventArgs("clearSelectionAfterAction"))
            saveSettings()
        End Set
    End Property
    Private _clearSelectionAfterAction As Object = False
    <Category("Values")>
    <DisplayName("Rounding")>
    <System.ComponentModel.Description("When a number is halfway between two others, round toward the nearest even number (IEEE Standard 754), or toward the nearest number that is away from zero.")>
    Public Property roundingPolicy As MidpointRounding
        Get
            Return _rounding
        End Get
        Set(value As MidpointRounding)
            _rounding = value
            OnPropertyChanged(New PropertyChangedEventArgs("roundingPolicy"))
            ' Recalculates before saving so shown values follow the new midpoint rule at once. For
            ' example, 2.5 rounded to an integer gives 2 under ToEven and 3 under AwayFromZero.
            apprun.recalcCurValues()
            saveSettings()
        End Set
    End Property
    <Category("Values")>
    <DisplayName("Sum values as displayed")>
    <System.ComponentModel.Description("Sum values as displayed, or using all available decimal places.")>
    Public Property precisionAsDisplayed As Boolean
        Get
            ' Backed by _cumulativeSumAsDisplayed; the XML element uses the property name
            ' precisionAsDisplayed.
            Return _cumulativeSumAsDisplayed
        End Get
        Set(value As Boolean)
            _cumulativeSumAsDisplayed = value
            OnPropertyChanged(New PropertyChangedEventArgs("precisionAsDisplayed"))
            apprun.recalcCurValues()
            saveSettings()
        End Set
    End Property
    <Category("Export to CSV")>
    <DisplayName("Round CSV values")>
    <System.ComponentModel.Description("When export to CSV, round export values.")>
    Public Property exportRoundValues As Boolean
        Get
            Return _exportRoundValues
        End Get
        Set(value As Boolean)
            _exportRoundValues = value
            OnPropertyChanged(New PropertyChangedEventArgs("exportRoundValues"))
            saveSettings()
        End Set
    End Property
    <Category("Values")>
    <DisplayName("Units style")>
    <System.ComponentModel.Description("If current CAD numbers look different than current system, try changing this options.")>
    <ItemsSource(GetType(culturesCombo))>
    Public Property displaycultureUnits As String
        Get
            Return _displaycultureUnits
        End Get
        Set(value As String)
            ' The culture string is stored first. The CultureInfo built from it is stored next,
            ' and its own change notification is raised because cultureNum has no setter.
            _displaycultureUnits = value
            OnPropertyChanged(New PropertyChangedEventArgs("displaycultureUnits"))
            ' CreateSpecificCulture throws for a name it does not recognise. That exception leaves
            ' the setter before the recalculation and the save.
            _culturenum = CultureInfo.CreateSpecificCulture(_displaycultureUnits)
            OnPropertyChanged(New PropertyChangedEventArgs("cultureNum"))
            apprun.recalcCurValues()
            saveSettings()
        End Set
    End Property
    <Category("Values")>
    <DisplayName("Trim numbers mixed with text")>
    <System.ComponentModel.Description("When there is a number in formula result mixed with text, trim trailing zeroes when aplicable. Resulting text will be as short as possible.")>
    Public Property trimTrailingZeros As Boolean
        Get
            Return _trimTrailingZeros
        End Get
        Set(value As Boolean)
            _trimTrailingZeros = value
            OnPropertyChanged(New PropertyChangedEventArgs("trimTrailingZeros"))
            apprun.recalcCurValues()
            saveSettings()
        End Set
    End Property
    ''' <summary>
    ''' VB runs field initializers in the order they are declared, so this field is set before
    ''' _culturenum uses it on the next line. The default is the culture of the thread that
    ''' constructs the object.
    ''' </summary>
    Private _displaycultureUnits As String = CultureInfo.CurrentCulture.Name
    Private _culturenum As CultureInfo = CultureInfo.CreateSpecificCulture(_displaycultureUnits)
    ''' <summary>
    ''' Read-only, so XmlSerializer does not write it. After loading, it is rebuilt when
    ''' displaycultureUnits is assigned.
    ''' </summary>
    <Browsable(False)>
    ReadOnly Property cultureNum As CultureInfo
        Get
            Return _culturenum
        End Get
    End Property

    Private _trimTrailingZeros As Boolean = False

    <Category("Insert")>
    <DisplayName("Position")>
    <System.ComponentModel.Description("Place next to object where the text will be inserted. On line and horizontal or aligned, in center of imaginary bounding box, or near centroid point when applicable.")>
    Public Property textRotationAndPosition As rotate2d
        Get
            Return _textRotationAndPosition
        End Get
        Set(value As rotate2d)
            _textRotationAndPosition = value
            OnPropertyChanged(New PropertyChangedEventArgs("textRotationAndPosition"))
            saveSettings()
        End Set
    End Property
    <Category("Insert")>
    <DisplayName("Alignment")>
    <System.ComponentModel.Description("Text alignment, relative to insertion point.")>
    Public Property textAlignment As textPoint
        Get
            Return _textAlignment
        End Get
        Set(value As textPoint)
            _textAlignment = value
            OnPropertyChanged(New PropertyChangedEventArgs("textAlignment"))
            saveSettings()
        End Set
    End Property
    Private _textAlignment As textPoint = textPoint.Bottom
    <Category("Insert")>
    <DisplayName("Rotate to most readable")>
    <System.ComponentModel.Description("Rotate text to most readable orientation in UCS")>
    Public Property mostReadable As Boolean
        Get
            Return _mostReadable
        End Get
        Set(value As Boolean)
            _mostReadable = value
            OnPropertyChanged(New PropertyChangedEventArgs("mostReadable"))
            saveSettings()
        End Set
    End Property
    Private _mostReadable As Boolean = True
    <Category("Insert")>
    <DisplayName("As fields")>
    <System.ComponentModel.Description("IMPORTANT:" & vbNewLine &
                                       "Fields are evaluated by AutoCAD where aplicable, including rounding." & vbNewLine &
                                       "Beware that some math functions may have a different syntax, especially in the case of trigonometry functions.")>
    Public Property useFields As Boolean
        Get
            Return _useFields
        End Get
        Set(value As Boolean)
            _useFields = value
            OnPropertyChanged(New PropertyChangedEventArgs("useFields"))
            saveSettings()
        End Set
    End Property
    Private _useFields As Boolean = False
    <Category("Values")>
    <DisplayName("Use parametric vars")>
    <System.ComponentModel.Description("Use AutoCAD parametric vars in formula.")>
    Public Property useCADParametricVars As Boolean
        Get
            Return _useCADParametricVars
        End Get
        Set(value As Boolean)
            _useCADParametricVars = value
            OnPropertyChanged(New PropertyChangedEventArgs("useCADParametricVars"))
            saveSettings()
        End Set
    End Property
    Private _useCADParametricVars As Boolean = False
    ''' <summary>
    ''' showL, showA, showF, showSF and showName are hidden toggles. Each one notifies and saves
    ''' like the visible settings.
    ''' </summary>
    <Browsable(False)>
    Public Property showL As Boolean
        Get
            Return _showL
        End Get
        Set(value As Boolean)
            _showL = value
            OnPropertyChanged(New PropertyChangedEventArgs("showL"))
            saveSettings()
        End Set
    End Property
    Private _showL As Boolean = True


    <Browsable(False)>
    Public Property showA As Boolean
        Get
            Return _showA
        End Get
        Set(value As Boolean)
            _showA = value
            OnPropertyChanged(New PropertyChangedEventArgs("showA"))
            saveSettings()
        End Set
    End Property
    Private _showA As Boolean = True

    <Browsable(False)>
    Public Property showF As Boolean
        Get
            Return _showF
        End Get
        Set(value As Boolean)
            _showF = value
            OnPropertyChanged(New PropertyChangedEventArgs("showF"))
            saveSettings()
            ' Keeps the rule that showSF can be True only while showF is True. Clearing showF also
            ' clears showSF, and that setter saves the file a second time.
            If value = False Then showSF = False
        End Set
    End Property
    Private _showF As Boolean = True
    <Browsable(False)>
    Public Property showSF As Boolean
        Get
            Return _showSF
        End Get
        Set(value As Boolean)
            _showSF = value
            OnPropertyChanged(New PropertyChangedEventArgs("showSF"))
            saveSettings()
            ' The other half of the same rule: turning showSF on turns showF on. The two setters
            ' cannot loop, because each cascades only in the direction that needs no call back.
            If value = True Then showF = True
        End Set
    End Property
    Private _showSF As Boolean = True

    <Browsable(False)>
    Property showName As Boolean
        Get
            Return _showName
        End Get
        Set(value As Boolean)
            _showName = value
            OnPropertyChanged(New PropertyChangedEventArgs("showName"))
            saveSettings()
        End Set
    End Property
    Private _showName As Boolean = False

    ''' <summary>
    ''' Shared by every setter. It passes a new PropertyChangedEventArgs naming the property, and
    ''' that name must match the property for bindings to refresh.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
''' <summary>
''' Keeps the list of formulas and the one currently selected, and saves them to mathformula3.xml.
''' The same _loaded gate as settings1 applies.
''' </summary>
Public Class mathformulasettings
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' The only serialized member. It starts empty and is filled from the XML file when one is
    ''' loaded.
    ''' </summary>
    Public Property listmathSingleF As System.Collections.ObjectModel.ObservableCollection(Of mathSingleF) = New System.Collections.ObjectModel.ObservableCollection(Of mathSingleF)
    ''' <summary>
    ''' Default formula named "fn.1". It is used only if the list is still empty when loaded() runs.
    ''' </summary>
    Private _currentFormula As mathSingleF = New mathSingleF With {.name = "fn.1"}
    Private _loaded As Boolean = False
    ''' <summary>
    ''' Ensures there is at least one formula and that the selection is one of the list's items. An
    ''' empty list receives the default formula. Otherwise the first formula replaces the default
    ''' selection, and the property setter triggers a recalculation.
    ''' </summary>
    Public Sub loaded()
        _loaded = True
        If listmathSingleF.Count = 0 Then
            listmathSingleF.Add(selectedmathSingleF)
        Else
            selectedmathSingleF = listmathSingleF.First()
        End If
    End Sub
    ''' <summary>
    ''' Not serialized, so the selection is not remembered between sessions; loaded() always starts
    ''' from the first formula.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()>
    Property selectedmathSingleF As mathSingleF
        Get
            Return _currentFormula
        End Get
        Set(value As mathSingleF)
            _currentFormula = value
            OnPropertyChanged(New PropertyChangedEventArgs("selectedmathSingleF"))
            ' Only refreshes the values computed from the formula. Choosing a formula does not
            ' save anything.
            apprun.recalcCurValues()
        End Set
    End Property

    ''' <summary>
    ''' Works like settings1.saveSettings but writes a different file and has no first-run flag. It
    ''' is public and is not called by this class's own setters.
    ''' </summary>
    Public Sub saveSettings()
        If Not _loaded Then Return
        Try
            Dim filename As String = Path.GetDirectoryName(New System.Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
            filename &= "\mathformula3.xml"
            Using stream As New FileStream(filename, FileMode.Create)
                Using writer As New StreamWriter(stream)
                    Dim x As New XmlSerializer(GetType(mathformulasettings))
                    x.Serialize(writer, Me)
                    writer.Close()
                End Using
            End Using
        Catch ex As Exception
            MsgBox("Error writting settings: " & ex.Message, , "Elnebex")
        End Try
    End Sub
    Private Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
