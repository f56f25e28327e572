' Serializable error whose translation comes from the translator that DB.DataAccessor supplies;
' each constructor hands text, an exception or both to ErrorBase.
Imports Microsoft.VisualBasic
Namespace Core
<Serializable()> Public Class ClientError
    Inherits EnterpriseCommon.Core.ErrorBase

    Public Overrides Function GetTranslator() As EnterpriseCommon.Core.ITranslator
        ' Looked up on each call, not cached.
        Return DB.DataAccessor.GetTranslator()
    End Function

    Public Sub New(ByVal Ex As Exception)
        MyBase.New(Ex)
    End Sub
    Public Sub New(ByVal ErrorText As String, ByVal ex As Exception)
        MyBase.New(ErrorText, ex)
    End Sub
    Public Sub New(ByVal ErrorText As String)
        MyBase.New(ErrorText)
    End Sub
End Class
End Namespace
