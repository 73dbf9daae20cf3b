' Stand-in for the CAD host's runtime API (the host is not to be had here): its exception and the
' attribute that names a command.

Namespace ZwSoft.ZwCAD.Runtime
    Public Class Exception
        Inherits System.Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(ByVal globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace
