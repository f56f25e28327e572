' Runs configured stored procedures as actions and builds the multi-bin and receiving actions on
' top of them. StoredProcedureCall.Perform builds a parameter set from the row's primary key, lets
' subclasses trim it through AdjustFilterSet, and merges parsed AdditionalParameters and caller
' parameters over it. It then executes the procedure through the business object's DataPump and
' turns a returned message into a StoredProcedureException. StoredProcedureCallWithKeyAdjust
' removes named keys at the AdjustFilterSet step. The transfer and receive actions save or extend
' parameters before calling the base, and the receive actions then chain a second posting
' procedure on the same row.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Threading
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Core
Imports EnterpriseClient.Core

#Region "General Actions"

Namespace Actions
''' <summary>
''' Summary of StoredProcedureCall.
''' </summary>
<Action("StoredProcedureCall")> _
Public Class StoredProcedureCall
    Inherits BaseAction

    'name of the method to be called in the derived class
    Private m_StoredProcedureName As String = Nothing
    Private m_NeedUpdate As Boolean = True
    ''' <summary>
    ''' Name of the procedure parameter passed to ExecuteStoredProc together with the message
    ''' variable; any non-empty message afterwards makes Perform throw.
    ''' </summary>
    Private m_MessageParameter As String
    ''' <summary>
    ''' Output parameter name; when set, Perform seeds it with 0 and logs a debug line if the
    ''' procedure leaves a non-zero value, without throwing.
    ''' </summary>
    Private m_ResultParameter As String
    ''' <summary>
    ''' Semicolon-separated name=value or name=value=type entries, parsed again on every Perform
    ''' call.
    ''' </summary>
    Private m_AdditionalParams As String
    Private m_CommandTimeout As String

    ''' <summary>
    ''' The base procedure action is always enabled; subclasses narrow this.
    ''' </summary>
    Public Overrides Function ShouldEnable(ByVal businessObject As IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property OnDB() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property StoredProcedureName() As String
        Get
            Return m_StoredProcedureName
        End Get
        Set(ByVal Value As String)
            m_StoredProcedureName = Value
        End Set
    End Property

    Public Property NeedUpdate() As Boolean
        Get
            Return m_NeedUpdate
        End Get
        Set(ByVal Value As Boolean)
            m_NeedUpdate = Value
        End Set
    End Property

    Public Property MessageParameter() As String
        Get
            Return m_MessageParameter
        End Get
        Set(ByVal Value As String)
            m_MessageParameter = Value
        End Set
    End Property

    Public Property ResultParameter() As String
        Get
            Return m_ResultParameter
        End Get
        Set(ByVal Value As String)
            m_ResultParameter = Value
        End Set
    End Property

    Public Property AdditionalParameters() As String
        Get
            Return m_AdditionalParams
        End Get
        Set(ByVal Value As String)
            m_AdditionalParams = Value
        End Set
    End Property

    Public Property CommandTimeout() As String
        Get
            Return m_CommandTimeout
        End Get
        Set(ByVal Value As String)
            ' Passes the value through DataHelper.ToInt with ConfigSettings.SqlCommandTimeout as
            ' the fallback argument, then stores it back as text so Perform can read it as an
            ' integer.
            m_CommandTimeout = DataHelper.ToInt(Value, ConfigSettings.SqlCommandTimeout).ToString()
        End Set
    End Property

    Public Overloads Overrides Sub Perform(ByVal businessObject As IBusinessObject, ByVal row As DataRow, _
        Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing)

        Diag.Assert(Not StringHelper.Nihil(Name), "Name not specified")
        Diag.Assert(Not StringHelper.Nihil(StoredProcedureName), "StoredProcedureName not specified")
        ' The row must come from the business object's DataSet, since the parameters are taken
        ' from the row while the call goes through that object's DataPump.
        Diag.Assert(row.Table.DataSet Is businessObject.DataSet, "row from a table not from businessObject's DataSet")

        Dim newData As DataSet = Nothing

        Dim filt As FilterSet = FilterSet.CreateFromPrimaryKeyForSP(row)

        ' Runs before the extra parameters are merged, so a key removed here can still be supplied
        ' again by AdditionalParameters or the caller.
        AdjustFilterSet(filt)

        'parse additional parameters
        If Not StringHelper.Nihil(AdditionalParameters) Then
            ' additionalParams is ByVal, so a FilterSet created here lives only for this call and
            ' the caller's argument stays Nothing.
            If additionalParams Is Nothing Then
                additionalParams = New FilterSet
            End If
            For Each param As String In AdditionalParameters.Split(";"c)
                ' Example: "Mode=Full" gives a string value, "Qty=5=System.Int32" converts "5"
                ' through Type.GetType to the integer 5, and any parts after the third are
                ' ignored.
                Dim parts() As String = param.Split("="c)
                Diag.Assert(parts.Length >= 2, "incorrect procedure parameter description")

                Dim value As Object
                If parts.Length = 2 Then
                    If parts(1).StartsWith("SessionKey_") Then
                        ' Strips the 11-character "SessionKey_" prefix, e.g.
                        ' "SessionKey_EmployeeID" becomes "EmployeeID".
                        Dim key As String = parts(1).Substring(11)

                        Select Case key
                            Case "CompanyID", "DivisionID", "DepartmentID"
                                ' Organisation keys come from the DataPump's session filters,
                                ' EmployeeID from the active SessionData, and any other key from
                                ' SessionData's filters, falling back to DBNull with a debug
                                ' warning when absent.
                                value = CType(businessObject.DataPump.SessionFilters, Dictionary(Of String, Object))(key)

                            Case "EmployeeID"
                                value = SessionData.ActiveInstance.EmployeeID

                            Case Else
                                If SessionData.ActiveInstance.SessionFilters.ContainsKey(key) Then
                                    value = SessionData.ActiveInstance.SessionFilters(key)
                                Else
                                    Diag.Dbg("warning: unknown session field {0}, using NULL", key)
                                    value = DBNull.Value
                                End If
                        End Select
                    Else
                        ' Without the prefix, the text after the equals sign is passed as a string
                        ' literal.
                        value = parts(1)
                    End If
                Else
                    value = Convert.ChangeType(parts(1), Type.GetType(parts(2)))
                End If

                additionalParams.Add(parts(0), value)
            Next
        End If

        'put additional parameters into the filterset
        If Not additionalParams Is Nothing Then
            ' Extra parameters override primary key values of the same name, e.g. a key filter
            ' CustomerID=A merged with an extra CustomerID=B sends B.
            For Each key As String In additionalParams.Keys
                If Not filt.ContainsKey(key) Then
                    filt.Add(key, additionalParams(key))
                Else
                    filt(key) = additionalParams(key)
                End If
            Next
        End If

        If Not StringHelper.Nihil(ResultParameter) Then
            If outputParams Is Nothing Then
                outputParams = New FilterSet
            End If

            If Not outputParams.ContainsKey(ResultParameter) Then
                ' Seeds the output parameter with 0 so it exists before the call; an entry
                ' supplied by the caller is kept as it is.
                outputParams.Add(ResultParameter, 0)
            End If
        End If

        ' When CommandTimeout was never set, ToInt receives Nothing with 0 as its fallback
        ' argument.
        Dim timeout As Integer = DataHelper.ToInt(CommandTimeout, 0)

        Dim message As String = ""
        ' Passes the private name field directly; message is read after the call to decide whether
        ' to throw.
        businessObject.DataPump.ExecuteStoredProc(m_StoredProcedureName, m_MessageParameter, message, filt, outputParams, newData, True, timeout)

        If Not StringHelper.Nihil(ResultParameter) Then
            ' A non-zero result is only logged and control continues to the message check, so a
            ' failure without a message does not throw.
            Dim result As Integer = CInt(outputParams(ResultParameter))
            If result <> 0 Then
                Diag.Dbg("stored procedure {0} fail. Returned result parameter {1}={2}", m_StoredProcedureName, ResultParameter, result)
            End If
        End If

        If Not StringHelper.Nihil(message) Then
            ' A non-empty message aborts the action, and because the exception propagates, callers
            ' such as UnPostAction skip their refill.
            Throw New StoredProcedureException(message)
        End If
    End Sub

    ''' <summary>
    ''' Hook for subclasses to edit the key-based filter before extra parameters are merged; the
    ''' base leaves it unchanged.
    ''' </summary>
    Friend Overridable Sub AdjustFilterSet(ByVal filt As FilterSet)
        'nothing
    End Sub

End Class

<Action("StoredProcedureCallWithKeyAdjust")> _
Public Class StoredProcedureCallWithKeyAdjust
    Inherits StoredProcedureCall

    Private m_RemoveKeys As String = Nothing

    Public Property RemoveKeys() As String
        Get
            Return m_RemoveKeys
        End Get
        Set(ByVal Value As String)
            m_RemoveKeys = Value
        End Set
    End Property

    Friend Overrides Sub AdjustFilterSet(ByVal filt As FilterSet)
        ' Splits on commas without trimming, so names must match exactly, e.g.
        ' "CompanyID,DivisionID" removes both; names absent from the filter are skipped.
        For Each key As String In m_RemoveKeys.Split(","c)
            If filt.ContainsKey(key) Then
                filt.Remove(key)
            End If
        Next
    End Sub
End Class
End Namespace

#End Region

#Region "Multi-Bin Actions"
Namespace Actions
<Action("TransferInventory")> _
Public Class TransferInventoryAction
    Inherits StoredProcedureCall

    Public Sub New()
        IsAcceptAction = True
        HideAcceptButton = True
    End Sub

    Public Overrides Function ShouldEnable(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then
            Return False
        End If

        Return True
    End Function

    Public Overloads Overrides Sub Perform(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing)
        ' Replaces any parameters the caller passed with the three transfer fields read from the
        ' row, which the base then merges over the key filter.
        additionalParams = New FilterSet

        additionalParams.Add("TransferWarehouseID", row.Item("TransferWarehouseID"))
        additionalParams.Add("TransferWarehouseBinID", row.Item("TransferWarehouseBinID"))
        additionalParams.Add("TransferQty", row.Item("TransferQty"))

        MyBase.Perform(businessObject, row, additionalParams, outputParams)
    End Sub
End Class

<Action("ReceiveRMA")> _
Public Class ReceiveRMAAction
    Inherits StoredProcedureCall

    Public Sub New()
        IsAcceptAction = True
        HideAcceptButton = True
    End Sub

    Public Overrides Function ShouldEnable(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then
            Return False
        End If

        For Each keyColumn As DataColumn In row.Table.PrimaryKey
            Select Case keyColumn.ColumnName
                Case "CompanyID", "DivisionID", "DepartmentID"
                    'fine column - ignore
                Case Else
                    If keyColumn.DataType Is GetType(String) Then
                        If Not IsDBNull(row(keyColumn)) AndAlso row(keyColumn).ToString = "DEFAULT" Then
                            Return False
                        End If
                    End If
            End Select
        Next

        Return True
    End Function

    Public Overloads Overrides Sub Perform(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing)

        ' Saves pending edits first, then runs the configured receiving procedure.
        businessObject.Update()

        MyBase.Perform(businessObject, row, additionalParams, outputParams)

        ' Then posts the RMA receipt through a separate call on the same row that carries only the
        ' key-based parameters; it is reached only if the first call threw nothing, and a non-zero
        ' Success is only logged.
        Call (New StoredProcedureCall With {.StoredProcedureName = "enterprise.RMAReceiving_Post", .ResultParameter = "Success", .Name = "RMAReceivingPost"}).Perform(businessObject, row, Nothing, Nothing)

    End Sub
End Class

<Action("ReceivePurchase")> _
Public Class ReceivePurchaseAction
    Inherits StoredProcedureCall

    Public Sub New()
        IsAcceptAction = True
        HideAcceptButton = True
    End Sub

    Public Overrides Function ShouldEnable(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then
            Return False
        End If

        For Each keyColumn As DataColumn In row.Table.PrimaryKey
            Select Case keyColumn.ColumnName
                Case "CompanyID", "DivisionID", "DepartmentID"
                    'fine column - ignore
                Case Else
                    If keyColumn.DataType Is GetType(String) Then
                        If Not IsDBNull(row(keyColumn)) AndAlso row(keyColumn).ToString = "DEFAULT" Then
                            Return False
                        End If
                    End If
            End Select
        Next

        Return True
    End Function

    Public Overloads Overrides Sub Perform(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing)

        businessObject.Update()

        MyBase.Perform(businessObject, row, additionalParams, outputParams)

        ' Same chain as RMA receiving: the posting procedure runs only after the first procedure
        ' returns no message, and Success is checked only for logging.
        Call (New StoredProcedureCall With {.StoredProcedureName = "enterprise.Receiving_Post", .ResultParameter = "Success", .Name = "ReceivingPost"}).Perform(businessObject, row, Nothing, Nothing)

    End Sub
End Class
End Namespace

#End Region

#Region "SDK Changes"
Namespace Actions
<Action("ReleaseOrderOnHold")> _
Public Class ReleaseOrderOnHoldAction
    Inherits PostAction

    Public Overrides Sub Perform(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing)
        ' Forwards the call unchanged to PostAction.Perform.
        MyBase.Perform(businessObject, row, additionalParams, outputParams)
    End Sub
End Class
End Namespace
#End Region
