Imports System.IO
Imports System.Xml

''' <summary>
''' Settings that hold after a restart, kept in settings.xml in the program's folder under the key
''' names of SettingKeys. A key that the file lacks takes its value from SettingDefaults.Values.
''' </summary>
Public Class Settings
    Private ReadOnly _fileName As String = Path.Combine(IOTool.GetThisDir(), "settings.xml")
    Private ReadOnly _values As New Dictionary(Of String, String)

    Public Sub New()
        If Not File.Exists(_fileName) Then Return
        Dim doc As New XmlDocument
        doc.Load(_fileName)
        For Each node As XmlElement In doc.DocumentElement.SelectNodes("Setting")
            _values(node.GetAttribute("key")) = node.GetAttribute("value")
        Next
    End Sub

    Public Function GetString(ByVal key As String) As String
        If _values.ContainsKey(key) Then Return _values(key)
        For row As Integer = 0 To SettingDefaults.Values.GetUpperBound(0)
            If SettingDefaults.Values(row, 0) = key Then Return SettingDefaults.Values(row, 1)
        Next
        Return ""
    End Function

    ' Stores the value and saves the file at once.
    Public Sub SetValue(ByVal key As String, ByVal value As String)
        _values(key) = value
        Dim writer As New XmlTextWriter(_fileName, System.Text.Encoding.UTF8)
        Try
            writer.Formatting = Formatting.Indented
            writer.WriteStartElement("Settings")
            For Each pair As KeyValuePair(Of String, String) In _values
                writer.WriteStartElement("Setting")
                writer.WriteAttributeString("key", pair.Key)
                writer.WriteAttributeString("value", pair.Value)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
        Finally
            writer.Close()
        End Try
    End Sub
End Class
