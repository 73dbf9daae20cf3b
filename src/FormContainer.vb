Imports System.Windows.Forms
Imports System.Windows.Forms.Integration
Imports dotNetRefManager.Utils.FromZRX

'The form that hosts the reference manager window

Public Class FormContainer
    Inherits Form

    Public Sub New()
        Dim window As New RefWindow()
        window.m_Container = Me
        ' ElementHost is the WinForms control that carries a WPF element, and docking it to Fill
        ' makes the reference window resize with the form, whose client area starts at 515 by 400.
        Controls.Add(New ElementHost With {.Dock = DockStyle.Fill, .Child = window})
        Text = LoadRes(306, "Reference Manager")
        ClientSize = New System.Drawing.Size(515, 400)
    End Sub
End Class
