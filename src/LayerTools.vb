' Three commands that act on the layer of a picked entity: making that layer current, recolouring
' either the layer or the entity, and gathering the layer's entities for a move. Each command
' first asks for one entity and quits if that prompt is not OK. It then reads the entity inside a
' transaction to reach its LayerId. The commands share no state. The move command hands its
' selection to the built-in MOVE by making it the pickfirst set and queuing the command string.
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.Windows
Public Class LayerTools

    <CommandMethod("LSetCurrent")> Public Sub SetCurrent()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Dim ptOption As New PromptEntityOptions(vbLf & "Select an object in the layer to set current:")
        Dim ptRes As PromptEntityResult = ed.GetEntity(ptOption)

        If ptRes.Status <> PromptStatus.OK Then
            Exit Sub
        End If

        Using trans As Transaction = db.TransactionManager.StartTransaction
            Dim en As Entity = trans.GetObject(ptRes.ObjectId, OpenMode.ForRead)
            If Not en Is Nothing Then
                ' Clayer takes a layer's ObjectId, so the entity's LayerId is assigned as it is;
                ' picking an entity already on the current layer leaves the header untouched.
                If Not db.Clayer = en.LayerId Then
                    db.Clayer = en.LayerId
                End If
            End If
            trans.Commit()
        End Using
    End Sub

    <CommandMethod("LChangeColor")> Public Sub LChangeColor()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Dim ptOption As New PromptEntityOptions(vbLf & "Select an object in the layer to change color:")
        Dim ptRes As PromptEntityResult = ed.GetEntity(ptOption)

        If ptRes.Status <> PromptStatus.OK Then
            Exit Sub
        End If

        ' The keyword picks the target: Layer writes the colour to the layer record, so entities
        ' coloured ByLayer follow it, while Object colours only the picked entity.
        Dim kwOption As New PromptKeywordOptions("")
        kwOption.Message = vbLf & "Change color: "
        kwOption.Keywords.Add("Layer")
        kwOption.Keywords.Add("Object")
        kwOption.Keywords.Default = "Layer"
        kwOption.AllowNone = True
        Dim kwRes As PromptResult = doc.Editor.GetKeywords(kwOption)

        If kwRes.Status <> PromptStatus.OK Then
            Exit Sub
        End If

        Dim keyWord As String = kwRes.StringResult

        ' The dialog runs before any transaction opens, so cancelling it leaves the drawing
        ' unchanged.
        Dim cDialog As New ColorDialog
        Dim res As Windows.Forms.DialogResult = cDialog.ShowDialog
        If res = Windows.Forms.DialogResult.OK Then

            Using trans As Transaction = db.TransactionManager.StartTransaction
                ' The entity is opened for read, as an entity on a locked layer can't be opened for
                ' write; the Object branch upgrades it to set its colour. The Layer branch writes the
                ' layer record instead.
                Dim en As Entity = trans.GetObject(ptRes.ObjectId, OpenMode.ForRead)
                If Not en Is Nothing Then
                    If keyWord = "Layer" Then
                        Dim layer As LayerTableRecord = trans.GetObject(en.LayerId, OpenMode.ForWrite)
                        layer.Color = cDialog.Color
                    ElseIf keyWord = "Object" Then
                        en.UpgradeOpen()
                        en.Color = cDialog.Color
                    Else
                        ' Leaving here disposes the transaction without a commit, so nothing is
                        ' written.
                        Exit Sub
                    End If
                End If
                trans.Commit()
            End Using
        End If

    End Sub

    <CommandMethod("LMoveObject")> Public Sub LMoveObject()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Dim ptOption As New PromptEntityOptions(vbLf & "Select an object in the layer to move:")
        Dim ptRes As PromptEntityResult = ed.GetEntity(ptOption)

        If ptRes.Status <> PromptStatus.OK Then
            Exit Sub
        End If

        Using trans As Transaction = db.TransactionManager.StartTransaction
            Dim en As Entity = trans.GetObject(ptRes.ObjectId, OpenMode.ForRead)
            If Not en Is Nothing Then
                Dim layer As LayerTableRecord = trans.GetObject(en.LayerId, OpenMode.ForRead)

                ' DxfCode.LayerName is group 8, so whatever the user selects is narrowed to
                ' entities on the picked entity's layer.
                Dim sFilter() As TypedValue = {New TypedValue(DxfCode.LayerName, layer.Name)}
                Dim sFil As New SelectionFilter(sFilter)
                Dim sRes As PromptSelectionResult = ed.GetSelection(sFil)

                If sRes.Status = PromptStatus.OK Then
                    Dim ss As SelectionSet = sRes.Value
                    If Not ss Is Nothing Then
                        ' The queued string runs only after this command returns, and MOVE then
                        ' starts with the pickfirst set already holding these entities; the
                        ' leading period and underscore call the built-in command by its English
                        ' name.
                        ed.SetImpliedSelection(ss)
                        ed.UpdateScreen()
                        doc.SendStringToExecute("._MOVE ", True, False, False)
                    Else
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End If
            trans.Commit()
        End Using
    End Sub
End Class
