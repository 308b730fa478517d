Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

''' <summary>
''' Profiles and the XML data files as XML through XmlSerializer. find/replace is applied to the
''' written text, e.g. "Ust_Proz" → "Ust-Proz" for a name XmlSerializer cannot write.
''' </summary>
Public Class Serializer
    Public Shared ReadOnly Property ProfilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TormeLio", "RenriRel", "Profiles")

    Public Shared Sub SerializeProfile(obj As Object, path As String, type As System.Type, Optional ns As String = "", Optional find As String = "", Optional replace As String = "", Optional enc As Encoding = Nothing)
        If enc Is Nothing Then enc = Encoding.UTF8
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Using sw As New StreamWriter(path, False, enc)
            Dim xs As New XmlSerializer(type, ns)
            xs.Serialize(sw, obj)
        End Using
        If Not String.IsNullOrEmpty(find) Then File.WriteAllText(path, File.ReadAllText(path, enc).Replace(find, replace), enc)
    End Sub

    Public Shared Function DeserializeProfile(path As String, type As System.Type) As Object
        Using sr As New StreamReader(path)
            Return New XmlSerializer(type).Deserialize(sr)
        End Using
    End Function
End Class
