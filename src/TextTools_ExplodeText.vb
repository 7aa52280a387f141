Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Public Class TextTools_ExplodeText

    ''' <summary>
    ''' Replaces a single-line text with one text per character along the original direction, then
    ''' erases the original.
    ''' </summary>
    <CommandMethod("ExplodeText")> Public Sub ExplodeText()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Using trans As Transaction = db.TransactionManager.StartTransaction
            Dim text As DBText = Nothing

            Do
                Dim ptOption As New PromptEntityOptions(vbLf & "Select a text object:")
                ptOption.SetRejectMessage(vbLf & "Must be a text object.")
                ptOption.AddAllowedClass(GetType(DBText), True)

                Dim ptRes As PromptEntityResult = ed.GetEntity(ptOption)

                If ptRes.Status <> PromptStatus.OK Then
                    Exit Sub
                End If

                text = trans.GetObject(ptRes.ObjectId, OpenMode.ForRead)
            Loop Until text IsNot Nothing

            Dim txtStr = text.TextString
            Dim txtRotation As Double = text.Rotation
            Dim basePt As Point3d = text.Position
            Dim txtWidth As Double = 0

            For i As Integer = 0 To txtStr.Length - 1
                Dim btr As BlockTableRecord = trans.GetObject(text.OwnerId, OpenMode.ForWrite)
                Dim singleStr As String = txtStr.Substring(i, 1)
                Dim newTxt As DBText = text.Clone
                newTxt.TextString = singleStr
                newTxt.Justify = AttachmentPoint.BaseLeft
                newTxt.Position = basePt
                ' The clone is measured at rotation 0, so its extents width is the advance along
                ' the text. The next base steps that width along txtRotation before the real
                ' rotation is restored. Example: at 90 degrees, a character 2.5 wide moves the
                ' next base 2.5 along +Y. A blank has no extents, so it steps the width of the
                ' character before it.
                newTxt.Rotation = 0
                btr.AppendEntity(newTxt)
                trans.AddNewlyCreatedDBObject(newTxt, True)
                If singleStr.Trim() <> "" Then
                    txtWidth = newTxt.GeometricExtents.MaxPoint.X - newTxt.GeometricExtents.MinPoint.X
                End If
                basePt = New Point3d(basePt.X + txtWidth * Math.Cos(txtRotation), basePt.Y + txtWidth * Math.Sin(txtRotation), basePt.Z)
                newTxt.Rotation = txtRotation
            Next

            text.UpgradeOpen()
            text.Erase()
            trans.Commit()
        End Using

    End Sub

End Class
