' Stand-in for ZWCAD's .NET API (ZwSoft.ZwCAD.Runtime): the attribute that names a typed command.
Namespace ZwSoft.ZwCAD.Runtime
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace
