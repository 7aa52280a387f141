' Stand-in for ZWCAD's .NET API (ZwSoft.ZwCAD.DatabaseServices): the drawing's database, read from and
' written to the plain drawing file that README.md describes. It keeps no undo: a transaction hands out
' the database's own objects, and what is changed is changed at once.
Imports System.Globalization
Imports System.IO
Imports ZwSoft.ZwCAD.Colors
Imports ZwSoft.ZwCAD.Geometry

Namespace ZwSoft.ZwCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum DxfCode
        LayerName = 8
    End Enum

    Public Enum AttachmentPoint
        BaseLeft
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target Is b.Target
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target IsNot b.Target
        End Operator
    End Structure

    Public Structure TypedValue
        Friend ReadOnly TypeCode As DxfCode, Value As Object

        Public Sub New(typeCode As DxfCode, value As Object)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub
    End Structure

    Public Structure Extents3d
        Public ReadOnly MinPoint As Point3d, MaxPoint As Point3d

        Friend Sub New(minPoint As Point3d, maxPoint As Point3d)
            Me.MinPoint = minPoint
            Me.MaxPoint = maxPoint
        End Sub

        Friend Function Contains(point As Point3d) As Boolean
            Return MinPoint.X <= point.X AndAlso point.X <= MaxPoint.X AndAlso MinPoint.Y <= point.Y AndAlso point.Y <= MaxPoint.Y
        End Function
    End Structure

    Public Class DBObject
        Implements IDisposable
        Friend IsErased As Boolean
        Public Property OwnerId As ObjectId

        ' A copy outside the database, with no id until it is appended.
        Public Function Clone() As Object
            Return MemberwiseClone()
        End Function

        Public Sub UpgradeOpen()
        End Sub

        Public Sub [Erase]()
            IsErased = True
        End Sub

        ' Lets go of a clone that was never appended; the stand-in holds nothing else to free.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property LayerId As ObjectId
        Public Property Color As Color
        Public MustOverride ReadOnly Property GeometricExtents As Extents3d

        Friend ReadOnly Property LayerName As String
            Get
                Return CType(LayerId.Target, LayerTableRecord).Name
            End Get
        End Property
    End Class

    Public Class DBText
        Inherits Entity
        Public Property TextString As String
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property Height As Double
        ' The drawing file holds left-justified texts only, so Position is always where a text starts.
        Public Property Justify As AttachmentPoint

        ' Every character is a cell as wide and as tall as the height. The text's box starts at
        ' Position and runs along Rotation; the extents are the axis-aligned box around it. A blank
        ' text draws nothing, so it has no extents.
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                If TextString.Trim() = "" Then Throw New InvalidOperationException("A blank text has no extents.")
                Dim width As Double = Height * TextString.Length
                Dim cos As Double = Math.Cos(Rotation), sin As Double = Math.Sin(Rotation)
                Dim xs() As Double = {0, width * cos, -Height * sin, width * cos - Height * sin}
                Dim ys() As Double = {0, width * sin, Height * cos, width * sin + Height * cos}
                Return New Extents3d(New Point3d(Position.X + xs.Min(), Position.Y + ys.Min(), 0), New Point3d(Position.X + xs.Max(), Position.Y + ys.Max(), 0))
            End Get
        End Property
    End Class

    Public Class LayerTableRecord
        Inherits DBObject
        Public Property Name As String
        Public Property Color As Color
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Private ReadOnly items As New List(Of Entity)

        Public Function AppendEntity(entity As Entity) As ObjectId
            items.Add(entity)
            entity.OwnerId = New ObjectId(Me)
            Return New ObjectId(entity)
        End Function

        ' The entities that are not erased, in the order they were appended.
        Friend Function Entities() As IEnumerable(Of Entity)
            Return items.Where(Function(entity) Not entity.IsErased)
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.Target
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Database
        Public Property Clayer As ObjectId
        Public ReadOnly TransactionManager As New TransactionManager
        Friend ReadOnly ModelSpace As New BlockTableRecord
        Private ReadOnly layers As New List(Of LayerTableRecord)

        ' Reads the drawing file, a record a line: LAYER name aci, CLAYER name, and
        ' TEXT layer aci x,y height rotation string (rotation in degrees, the string the rest of the line).
        Friend Sub New(path As String)
            Clayer = New ObjectId(Layer("0"))
            For Each line As String In File.ReadAllLines(path)
                Dim fields() As String = line.Split(New Char() {" "c}, 7)
                Select Case fields(0)
                    Case "LAYER"
                        Layer(fields(1)).Color = New Color(Short.Parse(fields(2)))
                    Case "CLAYER"
                        Clayer = New ObjectId(Layer(fields(1)))
                    Case "TEXT"
                        Dim xy() As String = fields(3).Split(","c)
                        ModelSpace.AppendEntity(New DBText With {
                            .LayerId = New ObjectId(Layer(fields(1))), .Color = New Color(Short.Parse(fields(2))),
                            .Position = New Point3d(ParseNumber(xy(0)), ParseNumber(xy(1)), 0), .Height = ParseNumber(fields(4)),
                            .Rotation = ParseNumber(fields(5)) * Math.PI / 180, .TextString = fields(6)})
                End Select
            Next
        End Sub

        ' Writes the drawing back in the same form: layers, CLAYER, then the texts in model space.
        Friend Sub Save(path As String)
            Dim lines As New List(Of String)
            For Each record As LayerTableRecord In layers
                lines.Add($"LAYER {record.Name} {record.Color.ColorIndex}")
            Next
            lines.Add("CLAYER " & CType(Clayer.Target, LayerTableRecord).Name)
            For Each text As DBText In ModelSpace.Entities().OfType(Of DBText)()
                lines.Add($"TEXT {text.LayerName} {text.Color.ColorIndex} {FormatNumber(text.Position.X)},{FormatNumber(text.Position.Y)} " &
                          $"{FormatNumber(text.Height)} {FormatNumber(text.Rotation * 180 / Math.PI)} {text.TextString}")
            Next
            File.WriteAllLines(path, lines)
        End Sub

        ' The layer of that name; one with colour 7 is made when the drawing has none yet.
        Private Function Layer(name As String) As LayerTableRecord
            Dim found As LayerTableRecord = layers.Find(Function(record) record.Name = name)
            If found Is Nothing Then
                found = New LayerTableRecord With {.Name = name, .Color = New Color(7)}
                layers.Add(found)
            End If
            Return found
        End Function

        Private Shared Function ParseNumber(text As String) As Double
            Return Double.Parse(text, CultureInfo.InvariantCulture)
        End Function

        ' At most 6 decimals; adding 0.0 turns -0 into 0.
        Private Shared Function FormatNumber(value As Double) As String
            Return (Math.Round(value, 6) + 0.0).ToString(CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
