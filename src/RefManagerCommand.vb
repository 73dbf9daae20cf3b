Imports ZwSoft.ZwCAD.Runtime

'The host command that opens the reference manager

Public Class RefManagerCommand
    <CommandMethod("REFMANAGER")>
    Public Sub RefManager()
        ZwSoft.ZwCAD.ApplicationServices.Application.ShowModalDialog(New FormContainer())
    End Sub
End Class
