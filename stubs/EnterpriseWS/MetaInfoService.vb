' Stand-in for the product's MetaInfoService web service (proxy: src/WsMetaInfoNS).
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Util

<WebService(Namespace:=ServerLink.DataNs)>
Public Class MetaInfoService
    Inherits WebService

    <WebMethod(EnableSession:=True)>
    Public Function GetObjectInfo(ByVal objectName As String) As Xml.XmlElement
        Try
            Return SimpleXmlSerializer.Serialize(Of ObjectInfo)(Accessor.GetObjectInfo(objectName))
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetSchema(ByVal objectName As String, ByVal isList As Boolean) As DataSet
        Try
            Return Accessor.GetSchema(objectName, TableType(isList))
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetObjectNames() As String()
        Try
            Return Accessor.GetObjectNames()
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function
End Class
