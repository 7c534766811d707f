' Reads and sets parametric variables in the current space of the working drawing through a single
' shared acParametrics instance. Each call runs inside its own transaction, and both methods throw
' SystemException when no database is open. setVar also locks the document, because it writes to
' the drawing.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace helpers
Public Class acVars
    Shared acpar As New acParametrics

    Public Shared Function getVars() As Dictionary(Of String, Tuple(Of String, Double))
        Dim acCurDb As Database = HostApplicationServices.WorkingDatabase

        If acCurDb Is Nothing Then Throw New SystemException("no open files")

        Dim objId As ObjectId = (acCurDb.CurrentSpaceId)

        Dim varDic As Dictionary(Of String, Tuple(Of String, Double))
        Using trans As Transaction = acCurDb.TransactionManager.StartTransaction()
            varDic = acpar.getVariables(objId, trans)

            trans.Commit()
        End Using

        Return varDic


    End Function
    Public Shared Sub setVar(name As String, expression As String)
        Dim acCurDb As Database = HostApplicationServices.WorkingDatabase

        If acCurDb Is Nothing Then Throw New SystemException("no open files")

        Dim acDoc As Document = Application.DocumentManager.GetDocument(acCurDb)

        ' The document lock is needed because the variable is added or changed from outside the
        ' command context; the transaction is opened inside it.
        Using acDoc.LockDocument()
            Using trans As Transaction = acCurDb.TransactionManager.StartTransaction()
                acpar.AddOrModifyVariable(name, expression, (acCurDb.CurrentSpaceId), trans)

                ' Save the changes and dispose of the transaction
                trans.Commit()
            End Using
        End Using

    End Sub

End Class
End Namespace
