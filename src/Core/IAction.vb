' Declares an action a business object can perform on a data row: display settings, target table
' and form, accept/reject roles, a ShouldEnable test against the object and row, and Perform,
' which runs it.
Imports EnterpriseCommon
Imports EnterpriseCommon.Core


Namespace Core
    Public Interface IAction
        Property Name() As String
        Property Title() As String
        Property NavigateUrl() As String
        Property Hidden() As Boolean


        ReadOnly Property OnDB() As Boolean
        ReadOnly Property IsCallBack() As Boolean
        Property TableType() As DBTableType
        Property TargetTable() As String
        Property ShowFor() As String
        Property TargetForm() As String

        ReadOnly Property NeedRebind() As Boolean


        Function ShouldEnable(ByVal businessObject As IBusinessObject, ByVal row As DataRow) As Boolean


        Property Button() As Object


        Property IsAcceptAction() As Boolean
        Property IsRejectAction() As Boolean
        Property HideAcceptButton() As Boolean
        Property OnClientClick() As String


        ReadOnly Property NavigateKey() As String


        ''' <summary>
        ''' The parameters match IBusinessObject.PerformAction, and outputParams is ByRef, so an
        ''' implementation can hand the caller a different FilterSet.
        ''' </summary>
        Sub Perform(ByVal businessObject As IBusinessObject, ByVal row As DataRow, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing)

    End Interface
End Namespace
