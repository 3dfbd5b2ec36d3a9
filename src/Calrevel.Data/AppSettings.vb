Imports System.Xml

Namespace Global.Calrevel.Data

    ''' <summary>
    ''' Named settings of an application, kept as XML as
    ''' &lt;root&gt;&lt;setting name="…"&gt;value&lt;/setting&gt;…&lt;/root&gt;.
    ''' </summary>
    Public Class AppSettings

        Private ReadOnly m_settings As New Dictionary(Of String, Object)

        Public Function ContainsSetting(ByVal name As String) As Boolean
            Return m_settings.ContainsKey(name)
        End Function

        ''' <summary>The value of a setting; Nothing when it is not set.</summary>
        Public Function Read(ByVal name As String) As Object
            Return Read(name, Nothing)
        End Function

        Public Function Read(ByVal name As String, ByVal defaultValue As Object) As Object
            Dim value As Object = Nothing
            If m_settings.TryGetValue(name, value) Then Return value
            Return defaultValue
        End Function

        ''' <summary>Sets a setting, replacing any value it had.</summary>
        Public Sub Write(ByVal name As String, ByVal value As Object)
            m_settings(name) = value
        End Sub

        Public Sub ClearSettings()
            m_settings.Clear()
        End Sub

        ''' <summary>Adds the settings of a document written by GetXML, replacing those of the same name.</summary>
        Public Sub ReadXML(ByVal xmlDoc As XmlDocument)
            For Each node As XmlNode In xmlDoc.DocumentElement.SelectNodes("setting")
                Write(node.Attributes("name").Value, node.InnerText)
            Next
        End Sub

        ''' <summary>The settings as a document under rootName; hasSettings tells whether there is any.</summary>
        Public Shared Function GetXML(ByVal settings As AppSettings, ByVal rootName As String, ByRef hasSettings As Boolean) As XmlDocument
            Dim xmlDoc As New XmlDocument
            Dim root As XmlElement = xmlDoc.AppendChild(xmlDoc.CreateElement(rootName))
            For Each setting As KeyValuePair(Of String, Object) In settings.m_settings
                Dim node As XmlElement = root.AppendChild(xmlDoc.CreateElement("setting"))
                node.SetAttribute("name", setting.Key)
                node.InnerText = Convert.ToString(setting.Value, Globalization.CultureInfo.InvariantCulture)
            Next
            hasSettings = settings.m_settings.Count > 0
            Return xmlDoc
        End Function

    End Class

End Namespace
