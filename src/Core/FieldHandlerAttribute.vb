Namespace Core


    ''' <summary>
    ''' Marks the class as Field Handler.
    ''' </summary>
    ''' <remarks>This attribute is used to locate the class in the assembly, or library.</remarks>
    <AttributeUsage(AttributeTargets.Class)> _
    Public Class FieldHandlerAttribute
        Inherits EnterpriseCommon.Discovery.LibAttribute


        Public Sub New(ByVal name As String)
            ' The "field-handler" category matches the one DB.LoadFieldHandlers passes to
            ' ObjectLoader, so marked classes are found there.
            MyBase.New("field-handler", name)
        End Sub
    End Class
End Namespace
