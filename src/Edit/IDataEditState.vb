' Declares one node in a tree of edit states. Each state has a parent, which is null at the root,
' registered children that can be found by key, and a row view over a business object. Lock,
' accept, reject, save and action calls operate on it. The two delegates give listeners the state,
' and ReceiveResult also passes a value of any type.
Imports EnterpriseCommon
Imports EnterpriseCommon.Core
Imports EnterpriseClient.Core

Namespace Edit
    Public Delegate Sub AcceptedHandler(ByVal state As IDataEditState)
    Public Delegate Sub ReceiveResultHandler(ByVal state As IDataEditState, ByVal value As Object)

    Public Interface IDataEditState
        Event Accepted As AcceptedHandler
        Event ReceiveResult As ReceiveResultHandler

        ''' <summary>
        ''' Parent state (<c>null</c> for root element)
        ''' </summary>
        ReadOnly Property Parent() As IDataEditState

        Property Index() As Integer

        ReadOnly Property RowView() As DataRowView
        ReadOnly Property DataView() As DataView
        ReadOnly Property BusinessObject() As IBusinessObject

        Property Url() As String

        ReadOnly Property Key() As DBDataKey

        ReadOnly Property Children() As IDataEditState()

        Function GetChildState(ByVal childKey As DBDataKey) As IDataEditState

        Function Lock(ByVal userName As String, ByVal TableName As String, ByVal bLock As Boolean) As Boolean
        Sub Flush()
        Sub PartialAccept()
        Sub Accept()
        Sub Reject()
        Sub [Save]()
        ''' <summary>
        ''' IBusinessObject.PerformAction takes a single DataRow, but this takes an optional array
        ''' of FilterSet keys. The other parameters match that method, and needFlush also defaults
        ''' to True.
        ''' </summary>
        Function PerformAction(ByVal name As String, Optional ByVal keys As FilterSet() = Nothing, Optional ByVal additionalParams As FilterSet = Nothing, _
                      Optional ByRef outputParams As FilterSet = Nothing, Optional ByVal needFlush As Boolean = True) As IAction

        Sub RegisterChild(ByVal child As IDataEditState)

        Sub RemoveChild(ByVal child As IDataEditState)

        Sub ChildResult(ByVal value As Object)

    End Interface
End Namespace
