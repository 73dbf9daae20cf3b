Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

Namespace Global.dotNetRefManager.Utils
    Public Class XmlHelper
        ''' <summary>
        ''' Writes obj with XmlSerializer into the file at path, in that encoding, replacing it.
        ''' </summary>
        Public Sub XmlSerializeToFile(ByVal obj As Object, ByVal path As String, ByVal encoding As Encoding)
            Using writer As New StreamWriter(path, False, encoding)
                Dim serializer As New XmlSerializer(obj.GetType())
                serializer.Serialize(writer, obj)
            End Using
        End Sub
    End Class
End Namespace
