Imports System.Globalization
Imports System.Resources

Namespace Global.dotNetRefManager.Utils
    Public Module FromZRX
        Private Const StringsName As String = "dotNetRefManager.dotNetRefManager.Resources"
        ''' <summary>
        ''' The plug-in's string resources, named by id; Nothing while the plug-in has no string
        ''' table.
        ''' </summary>
        Private ReadOnly strings As ResourceManager = If(GetType(FromZRX).Assembly.GetManifestResourceInfo(StringsName & ".resources") Is Nothing, Nothing, New ResourceManager(StringsName, GetType(FromZRX).Assembly))

        ''' <summary>
        ''' The string with that id for the current UI culture, or text where there is none.
        ''' </summary>
        Public Function LoadRes(ByVal id As Integer, ByVal text As String) As String
            If strings Is Nothing Then Return text
            Return If(strings.GetString(CStr(id), CultureInfo.CurrentUICulture), text)
        End Function
    End Module
End Namespace
