' Extension contract with list and detail flags, plus Filling and Filled calls that receive the
' business object.
Namespace Core
    Public Interface IObjectExtender
        ReadOnly Property AppliesToList() As Boolean
        ReadOnly Property AppliesToDetail() As Boolean

        Sub Filling(ByVal businessObject As IBusinessObject)
        Sub Filled(ByVal businessObject As IBusinessObject)
    End Interface
End Namespace
