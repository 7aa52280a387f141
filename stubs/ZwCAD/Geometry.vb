' Stand-in for ZWCAD's .NET API (ZwSoft.ZwCAD.Geometry): a point in the drawing.
Namespace ZwSoft.ZwCAD.Geometry
    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure
End Namespace
