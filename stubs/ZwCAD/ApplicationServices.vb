' Stand-in for ZWCAD (ZwSoft.ZwCAD.ApplicationServices): the host program. It opens a drawing file,
' loads the plug-in, runs the commands typed on standard input and, at the end of input, saves the
' drawing: mono ZwCAD.exe DRAWING PLUGIN.dll
Imports System.Reflection
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.Runtime

Namespace ZwSoft.ZwCAD.ApplicationServices
    Public Class Application
        Public Shared ReadOnly DocumentManager As New DocumentCollection
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Database As Database
        Public ReadOnly Editor As Editor

        Friend Sub New(path As String)
            Database = New Database(path)
            Editor = New Editor(Database)
        End Sub

        ' Queues the string as if it were typed after the current command: a space or a line end
        ' enters what stands before it.
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            Dim parts() As String = command.Split(" "c, ControlChars.Lf)
            For i As Integer = 0 To parts.Length - 2
                Editor.Pending.Enqueue(parts(i))
            Next
        End Sub
    End Class

    Public Module Host
        Public Function Main(args() As String) As Integer
            Dim doc As New Document(args(0))
            Application.DocumentManager.MdiActiveDocument = doc
            Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
            For Each type As Type In Assembly.LoadFrom(args(1)).GetTypes()
                For Each method As MethodInfo In type.GetMethods()
                    For Each command As CommandMethodAttribute In method.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                        commands(command.GlobalName) = method
                    Next
                Next
            Next
            Try
                Do
                    ' "." and "_" are command-line prefixes.
                    Dim name As String = doc.Editor.Ask(vbLf & "Command: ").TrimStart("."c, "_"c)
                    Dim registered As MethodInfo = Nothing
                    If commands.TryGetValue(name, registered) Then
                        registered.Invoke(Activator.CreateInstance(registered.DeclaringType), Nothing)
                    ElseIf name.Equals("MOVE", StringComparison.OrdinalIgnoreCase) Then
                        Move(doc.Editor)
                    ElseIf name <> "" Then
                        Console.WriteLine($"Unknown command ""{name}"".")
                    End If
                Loop
            Catch ex As Exception When TypeOf If(ex.InnerException, ex) Is EndOfInputException
            End Try
            doc.Database.Save(args(0))
            Return 0
        End Function

        ' The host's own MOVE: moves the pickfirst selection, or the objects selected now, by the
        ' difference between a base point and a second point.
        Private Sub Move(ed As Editor)
            Dim selection As SelectionSet = ed.Implied
            ed.Implied = Nothing
            If selection Is Nothing Then
                Dim selected As PromptSelectionResult = ed.GetSelection()
                If selected.Status <> PromptStatus.OK Then Return
                selection = selected.Value
            End If
            Dim basePoint As PromptPointResult = ed.GetPoint(vbLf & "Specify base point: ")
            If basePoint.Status <> PromptStatus.OK Then Return
            Dim secondPoint As PromptPointResult = ed.GetPoint(vbLf & "Specify second point: ")
            If secondPoint.Status <> PromptStatus.OK Then Return
            For Each text As DBText In selection.Ids.Select(Function(id) id.Target).OfType(Of DBText)()
                text.Position = New Point3d(text.Position.X + secondPoint.Value.X - basePoint.Value.X,
                                            text.Position.Y + secondPoint.Value.Y - basePoint.Value.Y, text.Position.Z)
            Next
        End Sub
    End Module
End Namespace
