Imports Microsoft.Win32

Namespace Global.dotNetRefManager.Utils
    ''' <summary>
    ''' Finds the installed font of a text style that names a typeface and no file.
    ''' </summary>
    Public Class FontHelper
        Public Shared Function getFontDir() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
        End Function

        ''' <summary>
        ''' The file of the installed TrueType font with that face name, from the Windows font list,
        ''' whose entries read "Arial (TrueType)" or "Cambria &amp; Cambria Math (TrueType)"; "" when
        ''' there is none.
        ''' </summary>
        Public Shared Function getFontFileName(ByVal typeFace As String) As String
            Using fonts As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts")
                If fonts IsNot Nothing Then
                    For Each entry As String In fonts.GetValueNames()
                        If entry.EndsWith(" (TrueType)") AndAlso entry.Substring(0, entry.Length - 11).Split({" & "}, StringSplitOptions.None).Contains(typeFace, StringComparer.OrdinalIgnoreCase) Then
                            Return CStr(fonts.GetValue(entry))
                        End If
                    Next
                End If
            End Using
            Return ""
        End Function
    End Class
End Namespace
