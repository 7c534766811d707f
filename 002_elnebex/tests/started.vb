Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' The add-in as the host starts it (elnebexApp) and as the first show of its palette sets it going,
''' short of building the WPF palette, which can't run here: the application's start, the settings
''' and formulas, and the tracking that the palette's Show state turns on.
''' </summary>
Public Module started
    ''' <summary>The data of the active drawing, which the palette shows.</summary>
    Public ReadOnly Property data As business.mydataholder1
        Get
            Return business.apprun.mydata1.activeData
        End Get
    End Property

    Public Function openDrawing(name As String) As Document
        Dim doc As Document = Core.Application.DocumentManager.Add(name)
        doc.Editor.Output = New StringWriter
        If sve.ap Is Nothing Then
            Call New elnebexApp().Initialize()
            GetType(aplikacija_dll.aplikacija).GetMethod("start", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(sve.ap, Nothing)
            business.apprun.start()
            sve.ap.acTrackObjects = True
        End If
        Return doc
    End Function

    Public Function addEntities(doc As Document, ParamArray ents As Entity()) As ObjectId()
        Dim ids As New List(Of ObjectId)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim space As BlockTableRecord = tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForWrite)
            For Each ent As Entity In ents
                ids.Add(space.AppendEntity(ent))
                tr.AddNewlyCreatedDBObject(ent, True)
            Next
            tr.Commit()
        End Using
        Return ids.ToArray()
    End Function

    ''' <summary>The user selects objects: the pick-first set changes, then the host goes idle.</summary>
    Public Sub selectObjects(doc As Document, ParamArray ids As ObjectId())
        doc.Editor.SetImpliedSelection(ids)
        Core.Application.RaiseIdle()
    End Sub
End Module
