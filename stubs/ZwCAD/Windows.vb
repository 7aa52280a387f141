' Stand-in for ZWCAD's .NET API (ZwSoft.ZwCAD.Windows): the colour dialog, asked on the command line.
Imports ZwSoft.ZwCAD.ApplicationServices

Namespace ZwSoft.ZwCAD.Windows
    Public Class ColorDialog
        Public Property Color As Colors.Color

        ' A colour index 1-255 gives OK and that colour; an empty line or anything else cancels.
        Public Function ShowDialog() As System.Windows.Forms.DialogResult
            Dim index As Short
            If Short.TryParse(Application.DocumentManager.MdiActiveDocument.Editor.Ask(vbLf & "Color index (1-255): "), index) AndAlso index >= 1 AndAlso index <= 255 Then
                Color = New Colors.Color(index)
                Return System.Windows.Forms.DialogResult.OK
            End If
            Return System.Windows.Forms.DialogResult.Cancel
        End Function
    End Class
End Namespace
