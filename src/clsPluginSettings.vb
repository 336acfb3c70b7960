''' <summary>
''' The plug-in's "General" settings, kept by the host as XML text and edited in its PropertyGrid.
''' </summary>
Public Class clsPluginSettings
    Public Property SourceCurrency As String = ""
    Public Property LocationCode As String = ""
    Public Property NominalCOGSDefault As String = ""
    Public Property NominalIncomeDefault As String = ""
    Public Property NominalAssetDefault As String = ""
    Public Property NominalWIPDefault As String = ""

    ''' <summary>An empty text, a setting never saved, gives the defaults.</summary>
    Public Shared Function DeserializeFromXML(ByVal XML As String) As clsPluginSettings
        If String.IsNullOrEmpty(XML) Then Return New clsPluginSettings
        Using oReader As New System.IO.StringReader(XML)
            Return CType(New System.Xml.Serialization.XmlSerializer(GetType(clsPluginSettings)).Deserialize(oReader), clsPluginSettings)
        End Using
    End Function

    Public Function SerializeToXML() As String
        Using oWriter As New System.IO.StringWriter
            Call New System.Xml.Serialization.XmlSerializer(GetType(clsPluginSettings)).Serialize(oWriter, Me)
            Return oWriter.ToString
        End Using
    End Function
End Class
