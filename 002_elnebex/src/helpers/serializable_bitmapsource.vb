' Converts a WPF BitmapSource to PNG bytes in a memory stream and back again.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.GraphicsInterface


Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports IO = System.IO

Namespace helpers
Class serializable_bitmapsource

    ''' <summary>
    ''' Returns Nothing for a Nothing input. The stream is left positioned at its end after Save, so
    ''' a reader must rewind it first.
    ''' </summary>
    Public Shared Function DataToStream(bitmapsource As BitmapSource) As IO.Stream

        If bitmapsource Is Nothing = True Then Return Nothing
        Dim mstr As New IO.MemoryStream

        Dim encoder As PngBitmapEncoder = New PngBitmapEncoder
        encoder.Frames.Add(BitmapFrame.Create(bitmapsource))
        encoder.Save(mstr)

        Return mstr
    End Function

    ''' <summary>
    ''' Null or empty streams give Nothing. Only the first frame is kept. OnLoad decodes all pixels
    ''' at once, and Freeze makes the result read-only so it can be used from any thread.
    ''' </summary>
    Public Shared Function dataFromstream(mstr As IO.MemoryStream) As BitmapSource
        If mstr Is Nothing Then Return Nothing
        If mstr.Length <= 0 Then Return Nothing

        Dim _bitmapsource As BitmapSource

        Dim decoder As BitmapDecoder

        decoder = BitmapDecoder.Create(mstr, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
        _bitmapsource = decoder.Frames(0)
        _bitmapsource.Freeze()

        Return _bitmapsource

    End Function

End Class
End Namespace
