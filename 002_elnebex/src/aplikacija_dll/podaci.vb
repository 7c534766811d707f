Imports elnebex.business

Namespace aplikacija_dll
''' <summary>
''' Data for one drawing, shared by its acSingleDoc and aktivni_podatci while that drawing is
''' active.
''' </summary>
Public Class podaci

    ' OVO NIJE VEZANO ZA AUTODESKOVI DB OBJEKTI

    ' mora bit property jer mnoge klase slušaju promjenu ove vrijednosti...
    Private _isSelectionChanged

    Public data As New mydataholder1

    ''' <summary>
    ''' Stays 0 until initScanDoc gives the first id, which is 51 or higher.
    ''' </summary>
    Private _myDataId As Long = 0

    ''' <summary>
    ''' Set by selection events and cleared in back_to_doc once an active drawing exists.
    ''' </summary>
    Public Property isSelectionChanged As Boolean
        Get
            Return _isSelectionChanged
        End Get
        Set(value As Boolean)
            _isSelectionChanged = value
        End Set
    End Property

    Public Property myDataId As Long
        Get
            Return _myDataId
        End Get
        Set(value As Long)
            _myDataId = value
        End Set
    End Property

End Class
End Namespace
