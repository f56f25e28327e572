Namespace Core


    ''' <summary>
    ''' Marks the class as Object Extender.
    ''' </summary>
    ''' <remarks>This attribute is used to locate the class in the assembly, or library.</remarks>
    <AttributeUsage(AttributeTargets.Class)> _
    Public Class ObjectExtenderAttribute
        Inherits EnterpriseCommon.Discovery.LibAttribute


        Public Sub New(ByVal name As String)
            ' The "object-extender" category matches the one DB.GetBusinessObject passes to
            ' ObjectLoader when loading extenders.
            MyBase.New("object-extender", name)
        End Sub
    End Class
End Namespace
