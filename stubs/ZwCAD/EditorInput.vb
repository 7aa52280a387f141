' Stand-in for ZWCAD's .NET API (ZwSoft.ZwCAD.EditorInput): the command line. Each prompt prints its
' message and reads one line of standard input; the end of input ends the command, and then the run.
Imports System.Globalization
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry

Namespace ZwSoft.ZwCAD.EditorInput
    Public Enum PromptStatus
        OK
        Cancel
        [Error]
    End Enum

    Friend Class EndOfInputException
        Inherits Exception
    End Class

    Public Class PromptResult
        Public ReadOnly Status As PromptStatus
        Public ReadOnly StringResult As String

        Friend Sub New(status As PromptStatus, Optional stringResult As String = Nothing)
            Me.Status = status
            Me.StringResult = stringResult
        End Sub
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult
        Public ReadOnly ObjectId As ObjectId

        Friend Sub New(status As PromptStatus, Optional objectId As ObjectId = Nothing)
            MyBase.New(status)
            Me.ObjectId = objectId
        End Sub
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Public ReadOnly Value As Point3d

        Friend Sub New(status As PromptStatus, Optional value As Point3d = Nothing)
            MyBase.New(status)
            Me.Value = value
        End Sub
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult
        Public ReadOnly Value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            MyBase.New(status)
            Me.Value = value
        End Sub
    End Class

    Public Class PromptEntityOptions
        Public Property Message As String
        Friend RejectMessage As String
        Friend ReadOnly Allowed As New List(Of Func(Of Type, Boolean))

        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public Sub SetRejectMessage(message As String)
            RejectMessage = message
        End Sub

        ' exactMatch allows that class alone; otherwise the classes derived from it too.
        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            Allowed.Add(Function(picked) If(exactMatch, picked Is type, type.IsAssignableFrom(picked)))
        End Sub
    End Class

    Public Class KeywordCollection
        Inherits List(Of String)
        Public Property [Default] As String
    End Class

    Public Class PromptKeywordOptions
        Public Property Message As String
        Public ReadOnly Property Keywords As New KeywordCollection
        Public Property AllowNone As Boolean

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class SelectionSet
        Friend ReadOnly Ids As New List(Of ObjectId)
    End Class

    Public Class SelectionFilter
        Private ReadOnly values() As TypedValue

        Public Sub New(values() As TypedValue)
            Me.values = values
        End Sub

        ' An entity is kept when it matches each value; DxfCode.LayerName is its layer's name, in any case.
        Friend Function Matches(entity As Entity) As Boolean
            Return values.All(Function(value) value.TypeCode = DxfCode.LayerName AndAlso
                                  String.Equals(entity.LayerName, CStr(value.Value), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class Editor
        Private ReadOnly db As Database
        ' What SendStringToExecute queued, read before standard input.
        Friend ReadOnly Pending As New Queue(Of String)
        ' The pickfirst selection that SetImpliedSelection keeps for the next command.
        Friend Implied As SelectionSet

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Friend Function Ask(prompt As String) As String
            Console.Write(prompt)
            Dim line As String = If(Pending.Count > 0, Pending.Dequeue(), Console.ReadLine())
            If line Is Nothing Then Throw New EndOfInputException
            Return line.Trim()
        End Function

        ' x,y gives OK and the point; an empty line cancels.
        Public Function GetPoint(message As String) As PromptPointResult
            Do
                Dim line As String = Ask(message)
                If line = "" Then Return New PromptPointResult(PromptStatus.Cancel)
                Dim point As Point3d? = ParsePoint(line)
                If point.HasValue Then Return New PromptPointResult(PromptStatus.OK, point.Value)
                Console.WriteLine("Invalid point.")
            Loop
        End Function

        ' Picks the first entity in model space whose extents hold the point; an empty line cancels.
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim picked As PromptPointResult = GetPoint(options.Message)
                If picked.Status <> PromptStatus.OK Then Return New PromptEntityResult(picked.Status)
                Dim entity As Entity = EntityAt(picked.Value)
                If entity Is Nothing Then
                    Console.WriteLine("Nothing selected.")
                ElseIf options.Allowed.Count > 0 AndAlso Not options.Allowed.Any(Function(allowed) allowed(entity.GetType())) Then
                    Console.WriteLine(options.RejectMessage)
                Else
                    Return New PromptEntityResult(PromptStatus.OK, New ObjectId(entity))
                End If
            Loop
        End Function

        ' A keyword or its unambiguous start, in any case, gives the keyword as declared; an empty
        ' line gives the default where AllowNone is set.
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Dim keywords As KeywordCollection = options.Keywords
            Do
                Dim line As String = Ask($"{options.Message}[{String.Join("/", keywords)}] <{keywords.Default}>: ")
                If line = "" AndAlso options.AllowNone Then Return New PromptResult(PromptStatus.OK, keywords.Default)
                Dim matching As List(Of String) = keywords.FindAll(Function(keyword) line <> "" AndAlso keyword.StartsWith(line, StringComparison.OrdinalIgnoreCase))
                If matching.Count = 1 Then Return New PromptResult(PromptStatus.OK, matching(0))
                Console.WriteLine("Invalid option keyword.")
            Loop
        End Function

        ' Asks until an empty line: a point adds the entity there, ALL adds every entity. Only the
        ' entities that match the filter are kept; an empty set gives Error.
        Public Function GetSelection(Optional filter As SelectionFilter = Nothing) As PromptSelectionResult
            Dim selection As New SelectionSet
            Do
                Dim line As String = Ask(vbLf & "Select objects: ")
                If line = "" Then Exit Do
                Dim found As New List(Of Entity)
                If line.Equals("ALL", StringComparison.OrdinalIgnoreCase) Then
                    found.AddRange(db.ModelSpace.Entities())
                Else
                    Dim picked As Entity = EntityAt(ParsePoint(line))
                    If picked IsNot Nothing Then found.Add(picked)
                End If
                If found.Count = 0 Then Console.WriteLine("Nothing selected.")
                For Each entity As Entity In found
                    If (filter Is Nothing OrElse filter.Matches(entity)) AndAlso Not selection.Ids.Contains(New ObjectId(entity)) Then
                        selection.Ids.Add(New ObjectId(entity))
                    End If
                Next
            Loop
            Return New PromptSelectionResult(If(selection.Ids.Count > 0, PromptStatus.OK, PromptStatus.Error), selection)
        End Function

        Public Sub SetImpliedSelection(selection As SelectionSet)
            Implied = selection
        End Sub

        ' There is no screen to refresh.
        Public Sub UpdateScreen()
        End Sub

        ' The first entity in model space whose extents hold the point; Nothing when there is no point.
        ' A blank text has no extents and can't be picked.
        Private Function EntityAt(point As Point3d?) As Entity
            Return db.ModelSpace.Entities().FirstOrDefault(Function(entity) point.HasValue AndAlso CType(entity, DBText).TextString.Trim() <> "" AndAlso
                                                               entity.GeometricExtents.Contains(point.Value))
        End Function

        Private Shared Function ParsePoint(line As String) As Point3d?
            Dim xy() As String = line.Split(","c)
            Dim x, y As Double
            If xy.Length = 2 AndAlso Double.TryParse(xy(0), NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso
               Double.TryParse(xy(1), NumberStyles.Float, CultureInfo.InvariantCulture, y) Then
                Return New Point3d(x, y, 0)
            End If
            Return Nothing
        End Function
    End Class
End Namespace
