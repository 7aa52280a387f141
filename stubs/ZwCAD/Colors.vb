' Stand-in for ZWCAD's .NET API (ZwSoft.ZwCAD.Colors): a colour, held as its colour index (256 is ByLayer).
Namespace ZwSoft.ZwCAD.Colors
    Public Class Color
        Public ReadOnly ColorIndex As Short

        Friend Sub New(colorIndex As Short)
            Me.ColorIndex = colorIndex
        End Sub
    End Class
End Namespace
