' Holds the add-in's shared runtime state and the numeric helpers that read it. apprun keeps one
' datacontainer with the active data, the application settings and the math formula settings.
' start loads both settings files from the assembly's folder once. Replacing activeData or
' appSettings calls recalcCurValues, which sets the parser's culture before recomputing values.
' mathCalc's rounding, scaling and formatting functions read globalRound, globalScale,
' globalAreaScale, roundingPolicy and cultureNum from that container at call time, so their output
' follows whatever data and settings are current.
Namespace business
Public Class apprun

#Region "data part"
    ''' <summary>
    ''' Guards start so the settings files are read once per process; it becomes True only after
    ''' both loads have returned.
    ''' </summary>
    Private Shared loaded As Boolean = False
    ''' <summary>
    ''' Raises PropertyChanged with the property name whenever one of its three parts is replaced,
    ''' so bound views can refresh.
    ''' </summary>
    Public Class datacontainer
        Implements ComponentModel.INotifyPropertyChanged

        Private _appSettings As New klase.settings1

        Private _mathformula As New klase.mathformulasettings

        Private _data As New mydataholder1
        Public Property activeData() As mydataholder1
            Get
                Return _data
            End Get

            Set(value As mydataholder1)
                _data = value
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs("activeData"))
                ' recalcCurValues goes through apprun.mydata1, not this instance, so it
                ' recalculates the new data only when this container is the shared one.
                apprun.recalcCurValues()

            End Set
        End Property

        Public Property appSettings() As klase.settings1
            Get
                Return _appSettings
            End Get
            Set(ByVal value As klase.settings1)
                _appSettings = value
                ' Each assignment runs loaded, writes the settings to disk and recalculates before
                ' notifying, so listeners see values already computed with the new culture.
                _appSettings.loaded()
                _appSettings.saveSettings()
                recalcCurValues()
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs("appSettings"))
            End Set
        End Property
        Public Property mathformulasettings() As klase.mathformulasettings
            Get
                Return _mathformula
            End Get
            Set(ByVal value As klase.mathformulasettings)
                _mathformula = value
                ' Unlike appSettings, this setter neither saves nor recalculates.
                _mathformula.loaded()
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs("mathformulasettings"))
            End Set
        End Property
        Private Sub OnPropertyChanged(e As ComponentModel.PropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, e)
        End Sub
        Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) _
            Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    End Class
    Private Shared _data As New datacontainer


    Public Shared Property mydata1() As datacontainer
        Get
            Return _data
        End Get
        Set(value As datacontainer)
            _data = value

        End Set
    End Property

    Private Shared _colors As New klase.colorBackground

    Public Shared Property colors() As klase.colorBackground
        Get
            Return _colors
        End Get
        Set(value As klase.colorBackground)
            _colors = value
        End Set
    End Property
#End Region

#Region "start restart"
    Public Shared Sub start()
        If loaded Then Exit Sub
        start2()
    End Sub

    Private Shared Sub start2()
        ' appSettings is assigned first; its setter recalculates the default activeData with the
        ' culture just loaded.
        mydata1.appSettings = loadSettings()
        mydata1.mathformulasettings = loadMathFormula()

        loaded = True
    End Sub


    Private Shared Function loadSettings() As klase.settings1
        Dim sets1 As New klase.settings1
        Try
            ' The settings files are looked up in the folder holding this assembly, taken from its
            ' CodeBase URI.
            Dim folder1 As String = System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
            Dim file1 As String = folder1 & "\settings3.xml"

            If IO.File.Exists(file1) = True Then
                Using stream3 As New IO.FileStream(file1, IO.FileMode.OpenOrCreate)
                    Using reader3 As New IO.StreamReader(stream3)
                        Dim ser1 As New Xml.Serialization.XmlSerializer(GetType(klase.settings1))
                        ' Deserialize returns Object, and the result is converted implicitly to
                        ' settings1.
                        sets1 = ser1.Deserialize(reader3)
                        reader3.Close()
                        sets1.loaded()
                        ' A stored first-run flag discards the file's contents, shows the about
                        ' screen and saves fresh defaults.
                        If sets1.isFirstRun = True Then
                            sets1 = New klase.settings1
                            acbusiness.showAboutFirstTimeEver()
                            sets1.loaded()
                            sets1.saveSettings()
                        End If
                    End Using
                End Using
            Else
                ' With no file yet, defaults are saved, which creates settings3.xml for the next
                ' start.
                acbusiness.showAboutFirstTimeEver()
                sets1.loaded()
                sets1.saveSettings()
            End If

        Catch ex As Exception
            ' On any error the function still returns sets1 as it stood when the error happened,
            ' either the defaults or the deserialized object.
            MsgBox("Error reading settings.", vbOKOnly, "Elnebex")
        End Try
        Return sets1
    End Function
    Private Shared Function loadMathFormula() As klase.mathformulasettings
        Dim math1 As New klase.mathformulasettings
        Try
            Dim folder1 As String = System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
            Dim file1 As String = folder1 & "\mathformula3.xml"

            If IO.File.Exists(file1) = True Then
                Using stream3 As New IO.FileStream(file1, IO.FileMode.OpenOrCreate)
                    Using reader3 As New IO.StreamReader(stream3)
                        Dim ser1 As New Xml.Serialization.XmlSerializer(GetType(klase.mathformulasettings))
                        math1 = ser1.Deserialize(reader3)
                        reader3.Close()
                    End Using
                End Using
            End If

        Catch ex As Exception
            MsgBox("Error reading math settings: " & ex.Message, vbOKOnly, "Elnebex")
        End Try
        ' loaded runs outside the Try, so it is called on the deserialized object, on the defaults
        ' when the file is missing, and after a read error.
        math1.loaded()
        Return math1
    End Function

#End Region

#Region "calculations"
    Public Shared Sub recalcCurValues()
        ' The parser takes the same culture used for display, so formulas parse numbers in the
        ' format the user sees.
        mathCalc.mparser.setCulture(mydata1.appSettings.cultureNum)
        mydata1.activeData.recalcValues()
    End Sub
    Public Shared Sub reconnect(connectdata As mydataholder1)
        ' Assigning through the property recalculates before removeNonPinned runs.
        mydata1.activeData = connectdata
        mydata1.activeData.removeNonPinned()
    End Sub

#End Region

End Class
Public Class mathCalc

#Region "data part"
    Private Shared _mparser As New klase.mymathparser

    Public Shared Property mparser() As klase.mymathparser
        Get
            Return _mparser
        End Get
        Set(value As klase.mymathparser)
            _mparser = value
        End Set
    End Property

#End Region

#Region "functions"
    Public Shared Function RoundNumber(number As Double) As Double
        ' roundingPolicy supplies the MidpointRounding mode; with globalRound 2, 1.2345 becomes
        ' 1.23.
        Return Math.Round(number, apprun.mydata1.activeData.globalRound, apprun.mydata1.appSettings.roundingPolicy)
    End Function
    Public Shared Function RoundNumberToString(number As Double) As String
        Return convertToString(RoundNumber(number))
    End Function
    Public Shared Function ScaleLength(lengthNum As Double) As Double
        Return lengthNum * apprun.mydata1.activeData.globalScale
    End Function
    Public Shared Function ScaleArea(areahNum As Double) As Double
        Return areahNum * apprun.mydata1.activeData.globalAreaScale
    End Function
    Public Shared Function convertToString(number As Double) As String
        ' The format string is built from the rounding digits; with globalRound 2 and an en-US
        ' culture, 1234.5 gives "1,234.50".
        Return number.ToString("N" & apprun.mydata1.activeData.globalRound, apprun.mydata1.appSettings.cultureNum)
    End Function
    Public Shared Function convertToStringMax(number As Double) As String
        ' G17 keeps enough digits to round-trip the full Double value.
        Return number.ToString("G17", apprun.mydata1.appSettings.cultureNum)
    End Function
    Public Shared Function convertToUnitsLength(number As Double) As String
        ' Formats in the drawing's current distance units with globalRound as the precision.
        Return Autodesk.AutoCAD.Runtime.Converter.DistanceToString(number, Autodesk.AutoCAD.Runtime.DistanceUnitFormat.Current, apprun.mydata1.activeData.globalRound)
    End Function
    Public Shared Function getIntToString(number As Integer) As String
        Return number.ToString("N0", apprun.mydata1.appSettings.cultureNum)
    End Function
    Public Shared Function convertToNum(number As String) As Double
        ' Any parse failure, including null or empty text, is rethrown as a plain exception with
        ' the message "Not a number.", dropping the original exception type.
        Try
            Return Double.Parse(number, apprun.mydata1.appSettings.cultureNum)
        Catch ex As Exception
            Throw New Exception("Not a number.")

        End Try

    End Function

#End Region


End Class
End Namespace
