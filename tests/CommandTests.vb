Imports System.IO
Imports Xunit
Imports ZwSoft.ZwCAD.ApplicationServices

' Each test starts the stand-in host on a drawing file with typed input, as a user does, and reads
' the saved drawing back. The tests share the console and the active document, so they run one at a time.
Public Class CommandTests
    Private output As String

    Private Function Run(drawing As String, input As String) As String
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, drawing.Replace("|", vbLf))
        Dim console As New StringWriter
        System.Console.SetIn(New StringReader(input.Replace("|", vbLf)))
        System.Console.SetOut(console)
        Assert.Equal(0, Host.Main({path, GetType(LayerTools).Assembly.Location}))
        output = console.ToString()
        Return File.ReadAllText(path).Replace(vbCrLf, vbLf).Replace(vbLf, "|")
    End Function

    <Fact>
    Public Sub LSetCurrentMakesThePickedLayerCurrentAfterAMiss()
        Dim saved As String = Run("LAYER Walls 2|LAYER Doors 1|TEXT Doors 256 0,0 2 0 D", "lsetcurrent|50,50|1,1|")
        Assert.Contains("Nothing selected.", output)
        Assert.Equal("LAYER 0 7|LAYER Walls 2|LAYER Doors 1|CLAYER Doors|TEXT Doors 256 0,0 2 0 D|", saved)
    End Sub
End Class
