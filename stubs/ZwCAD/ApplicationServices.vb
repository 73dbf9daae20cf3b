' Stand-in for the CAD host's application object and its preferences (the host is not to be had
' here). The printer style sheet and printer configuration folders lie beside the stand-in.
Imports System.IO
Imports System.Windows.Forms

Namespace ZwSoft.ZwCAD.ApplicationServices
    Public NotInheritable Class Application
        Public Shared ReadOnly Property ZcadApplication As Object = New Global.ZWCAD.ZcadApplication()

        Public Shared Function ShowModalDialog(ByVal formToShow As Form) As DialogResult
            Return formToShow.ShowDialog()
        End Function
    End Class
End Namespace

Namespace ZWCAD
    Public Class ZcadApplication
        Public ReadOnly Property Preferences As New ZcadPreferences()
    End Class

    Public Class ZcadPreferences
        Public ReadOnly Property Files As New ZcadPreferencesFiles()
    End Class

    Public Class ZcadPreferencesFiles
        Public Property PrinterStyleSheetPath As String = Path.Combine(ZwSoft.ZwCAD.DatabaseServices.HostApplicationServices.HostFolder, "Plot Styles")
        Public Property PrinterConfigPath As String = Path.Combine(ZwSoft.ZwCAD.DatabaseServices.HostApplicationServices.HostFolder, "Plotters")
    End Class
End Namespace
