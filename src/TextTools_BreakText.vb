Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
''' <summary>
''' Splits one single-line text into two at a picked character. secBasePt carries the start of the
''' second part from GetPosition to ExplodeText, so GetPosition must run first.
''' </summary>
Public Class TextTools_BreakText
    Dim secBasePt As Point3d
    <CommandMethod("BreakText")> Public Sub BreakText()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor
        Dim txtID As New ObjectId

        Do
            Dim opt As New PromptEntityOptions(vbLf & "Select a text:")
            opt.SetRejectMessage(vbLf & "Must be a text.")
            opt.AddAllowedClass(GetType(DBText), True)
            Dim res As PromptEntityResult = ed.GetEntity(opt)
            If res.Status <> PromptStatus.OK Then
                Exit Sub
            End If
            txtID = res.ObjectId
        Loop Until txtID <> Nothing

        ' These are the corners of the whole text's rotated box, used only to check that the break
        ' point lies on the text.
        Dim pts() As Point3d = CalPoint(txtID)

        Dim basePt As New Point3d

        Dim FirstInside As Boolean = False
        ' The prompt repeats until the point falls inside the box. A cancelled or failed point
        ' prompt leaves FirstInside False and asks again.
        Do
            Dim pointRes As PromptPointResult = doc.Editor.GetPoint(vbLf & "Specify the break point: ")
            If pointRes.Status = PromptStatus.OK Then
                basePt = pointRes.Value
                FirstInside = PointInFences(basePt, pts)
            End If
        Loop Until FirstInside = True

        ' transPos is the index of the last character that stays in the first text.
        Dim transPos As Integer = GetPosition(txtID, basePt)
        ExplodeText(txtID, transPos)
    End Sub
    Sub ExplodeText(TextID As ObjectId, i As Integer)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Using Trans As Transaction = db.TransactionManager.StartTransaction()
            Dim txt As DBText = Trans.GetObject(TextID, OpenMode.ForRead)
            Dim txtStr As String = txt.TextString
            Dim basePt As Point3d = txt.Position
            ' Example: "ABCDE" with i = 2 gives "ABC" and "DE".
            Dim firstStr As String = txtStr.Substring(0, i + 1)
            ' The clones keep the original's height, style, rotation and layer. Only the string
            ' and position change, and both parts are left-justified so that the position holds.
            Dim firstTxt As DBText = txt.Clone
            firstTxt.TextString = firstStr
            firstTxt.Justify = AttachmentPoint.BaseLeft
            firstTxt.Position = basePt

            Dim secStr As String = txtStr.Substring(i + 1, txtStr.Length - (i + 1))
            Dim secTxt As DBText = txt.Clone
            secTxt.TextString = secStr
            secTxt.Justify = AttachmentPoint.BaseLeft
            secTxt.Position = secBasePt
            Dim btr As BlockTableRecord = Trans.GetObject(txt.OwnerId, OpenMode.ForWrite)
            btr.AppendEntity(firstTxt)
            Trans.AddNewlyCreatedDBObject(firstTxt, True)
            btr.AppendEntity(secTxt)
            Trans.AddNewlyCreatedDBObject(secTxt, True)

            ' The source is upgraded for write only after both parts have been appended.
            txt.UpgradeOpen()
            txt.Erase()
            Trans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Walks the characters left to right, building each one's box at the running base point. It
    ''' stops at the first box containing pt, or at the last character, since the boxes run short of
    ''' the whole text's box by the gaps between letters. Every box takes the whole text's height,
    ''' and a blank, which has no extents, takes the width of the character before it.
    ''' </summary>
    Function GetPosition(TextID As ObjectId, pt As Point3d) As Integer
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Using Trans As Transaction = db.TransactionManager.StartTransaction()
            Dim txt As DBText = Trans.GetObject(TextID, OpenMode.ForRead)
            Dim txtStr As String = txt.TextString
            Dim ang As Double = txt.Rotation
            Dim basePt As Point3d = txt.Position
            Dim wholeTxt As DBText = txt.Clone
            wholeTxt.Rotation = 0
            Dim txtHeight As Double = wholeTxt.GeometricExtents.MaxPoint.Y - wholeTxt.GeometricExtents.MinPoint.Y
            wholeTxt.Dispose()
            Dim txtWidth As Double = 0
            Dim i As Integer
            For i = 0 To txtStr.Length - 1
                Dim singleStr As String = txtStr.Substring(i, 1)
                Dim newTxt As DBText = txt.Clone
                newTxt.TextString = singleStr
                newTxt.Position = basePt
                newTxt.Rotation = 0
                If singleStr.Trim() <> "" Then txtWidth = newTxt.GeometricExtents.MaxPoint.X - newTxt.GeometricExtents.MinPoint.X
                newTxt.Dispose()
                ' pt1 lies one width along the text direction and pt2 one height perpendicular to
                ' it. pt3 is the opposite corner. The order basePt, pt1, pt3, pt2 goes round the
                ' box, so the polygon does not cross itself.
                Dim pt1 As New Point3d(basePt.X + txtWidth * Math.Cos(ang), basePt.Y + txtWidth * Math.Sin(ang), 0)
                Dim pt2 As New Point3d(basePt.X + txtHeight * Math.Cos(ang + Math.PI * 0.5), basePt.Y + txtHeight * Math.Sin(ang + Math.PI * 0.5), 0)
                Dim pt3 As New Point3d(pt2.X + txtWidth * Math.Cos(ang), pt2.Y + txtWidth * Math.Sin(ang), 0)
                Dim pts(3) As Point3d
                pts(0) = basePt
                pts(1) = pt1
                pts(2) = pt3
                pts(3) = pt2
                ' The base advances before the test, so on exit basePt, and with it secBasePt, is
                ' the end of the hit character. Example: at angle 0 from x = 0 with widths 2 and
                ' 3, a hit on character 1 leaves x = 5.
                basePt = New Point3d(basePt.X + txtWidth * Math.Cos(ang), basePt.Y + txtWidth * Math.Sin(ang), basePt.Z)

                If PointInFences(pt, pts) = True OrElse i = txtStr.Length - 1 Then
                    Exit For
                End If

            Next
            secBasePt = basePt
            Return i
        End Using
    End Function
    ''' <summary>
    ''' Rotation is zeroed on a clone so the axis-aligned extents give the unrotated width and
    ''' height. The box is then rebuilt at the real angle.
    ''' </summary>
    Function CalPoint(TextID As ObjectId) As Point3d()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim width As Double, height As Double, ang As Double, basePt As Point3d
        Using Trans As Transaction = db.TransactionManager.StartTransaction()
            Dim txt As DBText = Trans.GetObject(TextID, OpenMode.ForRead)
            ang = txt.Rotation
            basePt = txt.Position
            Dim NewTxt As DBText = txt.Clone
            NewTxt.Rotation = 0
            width = NewTxt.GeometricExtents.MaxPoint.X - NewTxt.GeometricExtents.MinPoint.X
            height = NewTxt.GeometricExtents.MaxPoint.Y - NewTxt.GeometricExtents.MinPoint.Y
            NewTxt.Dispose()
            Trans.Commit()
        End Using
        Dim pt1 As New Point3d(basePt.X + width * Math.Cos(ang), basePt.Y + width * Math.Sin(ang), 0)
        Dim pt2 As New Point3d(basePt.X + height * Math.Cos(ang + Math.PI * 0.5), basePt.Y + height * Math.Sin(ang + Math.PI * 0.5), 0)
        Dim pt3 As New Point3d(pt2.X + width * Math.Cos(ang), pt2.Y + width * Math.Sin(ang), 0)
        Dim pts(3) As Point3d
        pts(0) = basePt
        pts(1) = pt1
        pts(2) = pt3
        pts(3) = pt2

        Return pts
    End Function

    ''' <summary>
    ''' Even-odd test: counts the edges crossed by a ray running right from pnt1, and an odd count
    ''' means inside. k is the next vertex, wrapping to 0 after the last.
    ''' </summary>
    Private Function PointInFences(ByVal pnt1 As Point3d, ByVal fencePnts() As Point3d) As Boolean
        Dim k As Integer
        Dim jj As Integer = 0, crossings As Integer = 0
        For jj = 0 To fencePnts.Length - 1
            ' The vertices loop back on themselves - to have a closed polygon
            k = If((jj = (fencePnts.Length - 1)), 0, k + 1)
            ' If the points don't form an edge in the fence 
            ' then continue looping
            If fencePnts(jj).Y = fencePnts(k).Y Then
                Continue For
            End If
            ' The half-open range (>= one end, < the other) counts a vertex lying on the ray once
            ' rather than twice.
            If ((pnt1.Y >= fencePnts(jj).Y) AndAlso (pnt1.Y < fencePnts(k).Y)) OrElse _
                ((pnt1.Y >= fencePnts(k).Y) AndAlso (pnt1.Y < fencePnts(jj).Y)) Then
                ' Y coordinate needs to fall between these
                ' two vertices
                If (pnt1.X < (((fencePnts(k).X - fencePnts(jj).X) * (pnt1.Y - fencePnts(jj).Y)) / (fencePnts(k).Y - fencePnts(jj).Y)) + fencePnts(jj).X) Then
                    crossings += 1
                End If
            End If
        Next
        ' Return true if an odd number of intersections are found
        Return (crossings Mod 2) > 0
    End Function

End Class
