' Tags a class with the "action" kind and the name passed in.
Imports EnterpriseCommon.Discovery

Namespace Core

<AttributeUsage(AttributeTargets.Class)> _
Public Class ActionAttribute
    Inherits LibAttribute

    Public Sub New(ByVal name As String)
        MyBase.New("action", name)
    End Sub

End Class
End Namespace
