' Stand-in for the product's MetaInfoService web service (proxy: src/WsMetaInfoNS).
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Util

<WebService(Namespace:=ServerLink.DataNs)>
Public Class MetaInfoService
    Inherits WebService

    <WebMethod(EnableSession:=True)>
    Public Function GetObjectInfo(ByVal objectName As String) As Xml.XmlElement
        Return Run(Function() SimpleXmlSerializer.Serialize(Of ObjectInfo)(Accessor.GetObjectInfo(objectName)))
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetSchema(ByVal objectName As String, ByVal isList As Boolean) As DataSet
        Return Run(Function() Accessor.GetSchema(objectName, TableType(isList)))
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetObjectNames() As String()
        Return Run(Function() Accessor.GetObjectNames())
    End Function
End Class
