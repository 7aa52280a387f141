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

    <Fact>
    Public Sub LChangeColorRecoloursTheLayerOrTheObjectAndKeepsAllOnCancel()
        Dim saved As String = Run("LAYER Doors 1|TEXT Doors 256 0,0 2 0 D1|TEXT Doors 256 0,10 2 0 D2",
                                  "LChangeColor|1,1||3|lchangecolor|1,11|o|5|LChangeColor|1,1|x|Object||")
        Assert.Contains("Invalid option keyword.", output)
        Assert.Equal("LAYER 0 7|LAYER Doors 3|CLAYER 0|TEXT Doors 256 0,0 2 0 D1|TEXT Doors 5 0,10 2 0 D2|", saved)
    End Sub

    <Fact>
    Public Sub LMoveObjectMovesOnlyTheFilteredSelectionAndSkipsMoveWhenItIsEmpty()
        ' The first LMoveObject selects nothing on Doors; had it queued MOVE, MOVE would take the second's input.
        Dim saved As String = Run("LAYER Walls 2|LAYER Doors 1|TEXT Walls 256 0,0 2 0 A|TEXT Walls 256 0,10 2 0 B|TEXT Doors 256 20,0 2 0 C",
                                  "LMoveObject|21,1|1,1|1,11||LMoveObject|1,1|ALL||0,0|100,0|")
        Assert.Equal("LAYER 0 7|LAYER Walls 2|LAYER Doors 1|CLAYER 0|" &
                     "TEXT Walls 256 100,0 2 0 A|TEXT Walls 256 100,10 2 0 B|TEXT Doors 256 20,0 2 0 C|", saved)
    End Sub

    <Fact>
    Public Sub BreakTextSplitsAtThePickedCharacterAndAsksAgainOutsideTheText()
        ' A blank has no extents, so the break at the space takes the width of the letter before it.
        Dim saved As String = Run("TEXT Walls 256 0,0 2 0 ABCDE|TEXT Walls 256 20,0 2 90 ABCDE|TEXT Walls 256 0,10 2 0 A B",
                                  "BreakText|1,1|50,50|5,1|BreakText|19,1|19,5|BreakText|1,11|3,11|")
        Assert.Equal("LAYER 0 7|LAYER Walls 7|CLAYER 0|TEXT Walls 256 0,0 2 0 ABC|TEXT Walls 256 6,0 2 0 DE|" &
                     "TEXT Walls 256 20,0 2 90 ABC|TEXT Walls 256 20,6 2 90 DE|TEXT Walls 256 0,10 2 0 A |TEXT Walls 256 4,10 2 0 B|", saved)
    End Sub

    <Fact>
    Public Sub ExplodeTextStepsEachCharacterAlongTheRotation()
        Dim saved As String = Run("TEXT Walls 2 0,0 2 90 ABC|TEXT Doors 256 30,30 2 0 Other|TEXT Doors 256 0,10 2 0 A B",
                                  "explodetext|-1,1|ExplodeText|1,11|")
        Assert.Equal("LAYER 0 7|LAYER Walls 7|LAYER Doors 7|CLAYER 0|TEXT Doors 256 30,30 2 0 Other|" &
                     "TEXT Walls 2 0,0 2 90 A|TEXT Walls 2 0,2 2 90 B|TEXT Walls 2 0,4 2 90 C|" &
                     "TEXT Doors 256 0,10 2 0 A|TEXT Doors 256 2,10 2 0  |TEXT Doors 256 4,10 2 0 B|", saved)
    End Sub
End Class
