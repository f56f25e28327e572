' Stand-in for the product's LockService web service (proxy: src/WsLockNS).
<WebService(Namespace:=ServerLink.DataNs)>
Public Class LockService
    Inherits WebService

    <WebMethod(EnableSession:=True)>
    Public Function Lock(ByVal key As String()(), ByVal objectName As String, ByVal tableName As String, ByVal userName As String, ByVal lockOn As Boolean) As Boolean
        Try
            Return Accessor.GetLocker(ToFilterSet(key), objectName, tableName, userName).Lock(lockOn)
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function
End Class
