Imports System.Xml.Serialization

Namespace Discovery
    ''' <summary>
    ''' Names a plug-in by the name of its LibAttribute and gives the property values to set on it.
    ''' </summary>
    <Serializable()> _
    Public Class ObjectDescriptor
        <XmlAttribute()> Public Property Name As String
        <XmlElement("Property")> Public Property Properties As ObjectProperty()
    End Class

    <Serializable()> _
    Public Class ObjectProperty
        <XmlAttribute()> Public Property Name As String
        <XmlText()> Public Property Value As String
    End Class
End Namespace
