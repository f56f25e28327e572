' Defines the action objects that a business object can run against a data row. BaseAction
' implements IAction with settable display and targeting properties and overridable defaults, and
' leaves Perform to each subclass. The assembly, company and payroll actions derive from
' StoredProcedureCall. Each builds FilterSet parameters from the row and calls the base Perform,
' and the first two turn a numeric result code into a StoredProcedureException. MemorizeAction
' flips a row's Memorize flag through the business object and keeps its Title in step, and
' NothingAction does no work.
Option Strict On
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Diagnostics
Namespace Actions

    ''' <summary>
    ''' Abstract base for actions. Callers set Name, Title, targeting and button flags through
    ''' properties, and subclasses override OnDB, IsCallBack, ShouldEnable, NeedRebind or
    ''' NavigateKey only where the defaults below do not fit.
    ''' </summary>
    <Core.Action("BaseAction")> _
    Public MustInherit Class BaseAction
        Implements IAction

        ''' <summary>
        ''' Starts as Nothing, while Title, NavigateUrl, TargetTable and OnClientClick start as
        ''' empty strings, so code that reads Name before it is set gets Nothing.
        ''' </summary>
        Private m_Name As String = Nothing
        Private m_Title As String = ""
        Private m_NavigateUrl As String = ""
        Private m_Hidden As Boolean = False
        ''' <summary>
        ''' Defaults to the master table type until a caller assigns another DBTableType.
        ''' </summary>
        Private m_TableType As DBTableType = DBTableType.Master
        Private m_TargetTable As String = ""
        Dim m_Owner As Object
        ''' <summary>
        ''' When left unset, ShowFor reports TargetTable instead; see the ShowFor getter.
        ''' </summary>
        Dim m_ShowFor As String
        Dim m_Button As Object
        ''' <summary>
        ''' Backs HideAcceptButton; the stored procedure subclasses below set it to True in their
        ''' constructors.
        ''' </summary>
        Private m_HideOkButton As Boolean = False
        Private m_IsAcceptAction As Boolean = False
        Private m_IsRejectAction As Boolean = False
        Private m_TargetForm As String
        Private m_OnClientClick As String = ""

        Public Property Name() As String Implements IAction.Name
            Get
                Return m_Name
            End Get
            Set(ByVal Value As String)
                m_Name = Value
            End Set
        End Property

        Public Property Title() As String Implements IAction.Title
            Get
                Return m_Title
            End Get
            Set(ByVal value As String)
                m_Title = value
            End Set
        End Property

        Public Property NavigateUrl() As String Implements IAction.NavigateUrl
            Get
                Return m_NavigateUrl
            End Get
            Set(ByVal value As String)
                m_NavigateUrl = value
            End Set
        End Property

        Public Property Hidden() As Boolean Implements IAction.Hidden
            Get
                Return m_Hidden
            End Get
            Set(ByVal value As Boolean)
                m_Hidden = value
            End Set
        End Property

        Public Property Button As Object Implements IAction.Button
            Get
                Return m_Button
            End Get
            Set(value As Object)
                m_Button = value
            End Set
        End Property

        Public Overridable ReadOnly Property OnDB() As Boolean Implements IAction.OnDB
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property IsCallBack() As Boolean Implements IAction.IsCallBack
            Get
                Return False
            End Get
        End Property

        Public Overridable Property HideAcceptButton() As Boolean Implements IAction.HideAcceptButton
            Get
                Return m_HideOkButton
            End Get
            Set(ByVal value As Boolean)
                m_HideOkButton = value
            End Set
        End Property

        Public Overridable Property IsAcceptAction() As Boolean Implements IAction.IsAcceptAction
            Get
                Return m_IsAcceptAction
            End Get
            Set(value As Boolean)
                m_IsAcceptAction = value
            End Set
        End Property

        Public Overridable Property IsRejectAction() As Boolean Implements IAction.IsRejectAction
            Get
                Return m_IsRejectAction
            End Get
            Set(value As Boolean)
                m_IsRejectAction = value
            End Set
        End Property

        Public Property TableType() As DBTableType Implements IAction.TableType
            Get
                Return m_TableType
            End Get
            Set(ByVal value As DBTableType)
                m_TableType = value
            End Set
        End Property

        Public Property TargetTable() As String Implements IAction.TargetTable
            Get
                Return m_TargetTable
            End Get
            Set(ByVal Value As String)
                m_TargetTable = Value
            End Set
        End Property

        Public Property ShowFor() As String Implements IAction.ShowFor
            Get
                ' Falls back to TargetTable whenever StringHelper.Nihil judges the stored value
                ' unset, so ShowFor only needs setting when it should differ from the target
                ' table. For example, with TargetTable "Orders" and ShowFor never assigned, the
                ' getter returns "Orders".
                If (StringHelper.Nihil(m_ShowFor)) Then
                    Return m_TargetTable
                Else
                    Return m_ShowFor
                End If
            End Get
            Set(ByVal value As String)
                m_ShowFor = value
            End Set
        End Property

        Public Property TargetForm() As String Implements IAction.TargetForm
            Get
                Return m_TargetForm
            End Get
            Set(ByVal Value As String)
                m_TargetForm = Value
            End Set
        End Property

        ''' <summary>
        ''' By default the action is enabled for every row; overrides may also change other state
        ''' here, as MemorizeAction does with Title.
        ''' </summary>
        Public Overridable Function ShouldEnable(ByVal businessObject As IBusinessObject, ByVal row As DataRow) As Boolean Implements IAction.ShouldEnable
            Return True
        End Function

        ''' <summary>
        ''' Defaults to True for every action that does not override it.
        ''' </summary>
        Public Overridable ReadOnly Property NeedRebind() As Boolean Implements IAction.NeedRebind
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property NavigateKey() As String Implements IAction.NavigateKey
            Get
                Return ""
            End Get
        End Property

        Public Property OnClientClick() As String Implements IAction.OnClientClick
            Get
                Return m_OnClientClick
            End Get
            Set(ByVal value As String)
                m_OnClientClick = value
            End Set
        End Property

        ''' <summary>
        ''' Each concrete action supplies the work. outputParams is ByRef, so an override can
        ''' replace the caller's set and the caller sees the new instance.
        ''' </summary>
        Public MustOverride Sub Perform(ByVal businessObject As IBusinessObject, _
         ByVal row As DataRow, _
         Optional ByVal additionalParams As FilterSet = Nothing, _
         Optional ByRef outputParams As FilterSet = Nothing) Implements IAction.Perform

    End Class

    ''' <summary>
    ''' Stored procedure action that marks itself as an accept action and hides the accept button;
    ''' Perform reads WarehouseID, WarehouseBinID and QtyRequired from the row.
    ''' </summary>
    <Action("CreateAssembly")> _
    Public Class CreateAssemblyAction
        Inherits StoredProcedureCall

        Public Sub New()
            IsAcceptAction = True
            HideAcceptButton = True
        End Sub

        Public Overrides ReadOnly Property OnDB() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns exactly what the base ShouldEnable returns: False passes straight through, and
        ''' True falls to the final Return True.
        ''' </summary>
        Public Overrides Function ShouldEnable(ByVal businessObject As IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
            Dim ret As Boolean
            ret = MyBase.ShouldEnable(businessObject, row)
            If (Not ret) Then
                Return ret
            End If
            Return True

        End Function

        Public Overrides Sub Perform(ByVal businessObject As IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)

            ' Both parameter sets passed in are replaced. The caller's additionalParams are
            ' ignored, and because outputParams is ByRef, the caller receives the new output set.
            additionalParams = New FilterSet()
            outputParams = New FilterSet
            additionalParams("WarehouseID") = row("WarehouseID")
            additionalParams("WarehouseBinID") = row("WarehouseBinID")

            ' QtyRequired is copied from the row into the output set, and Result starts at 0,
            ' which is the value read below if the procedure never writes Result.
            outputParams("QtyRequired") = row("QtyRequired")
            outputParams("Result") = 0

            ' A StoredProcedureException from the base call is swallowed here, so failure is then
            ' reported only through the Result code below.
            Try
                MyBase.Perform(businessObject, row, additionalParams, outputParams)
            Catch ex As StoredProcedureException
            End Try

            Dim ret As Integer = CInt(DataHelper.ToDouble(outputParams("Result")))
            Dim err As String = ""
            Select Case ret
                Case 0
                    err = "Assembly was not created: It is not enough existing items to create requested Assembly Quantity."
                Case 2
                    err = "Assembly was not created: Assembly Quantity should be more then 0."
                Case 1
                    err = ""
                Case Else
                    err = "Assembly was not created: Error during assembly creatin occured"
            End Select

            ' Every non-empty message, which means every code except 1, is thrown to the caller as
            ' a StoredProcedureException.
            If (err <> "") Then
                Throw New StoredProcedureException(err)
            End If

        End Sub

    End Class


    ''' <summary>
    ''' Stored procedure action flagged as a reject action with the accept button hidden; Perform
    ''' passes the row's organisation IDs as the new company's IDs.
    ''' </summary>
    <Action("CreateObject")> _
    Public Class CreateObjectAction
        Inherits StoredProcedureCall

        Public Sub New()
            IsRejectAction = True
            HideAcceptButton = True

        End Sub

        Public Overrides ReadOnly Property OnDB() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function ShouldEnable(ByVal businessObject As IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
            Dim ret As Boolean
            ret = MyBase.ShouldEnable(businessObject, row)
            If (Not ret) Then
                Return ret
            End If
            Return True

        End Function

        Public Overrides Sub Perform(ByVal businessObject As IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)

            ' Pending changes are flushed before the row is edited below.
            businessObject.Flush()

            Dim params As New EnterpriseCommon.Core.FilterSet
            ' The row's own Company, Division and Department IDs are captured as the New*
            ' parameters first. The next three lines then overwrite them in the row with the
            ' active session's filter values, before the base call sees the row.
            params("NewCompanyID") = row("CompanyID")
            params("NewDivisionID") = row("DivisionID")
            params("NewDepartmentID") = row("DepartmentID")
            row("CompanyID") = SessionData.ActiveInstance.SessionFilters("CompanyID")
            row("DivisionID") = SessionData.ActiveInstance.SessionFilters("DivisionID")
            row("DepartmentID") = SessionData.ActiveInstance.SessionFilters("DepartmentID")

            ' The caller's additionalParams and outputParams are not used; Ret is seeded with -1
            ' in a local set instead.
            Dim localOutputParams As New EnterpriseCommon.Core.FilterSet
            localOutputParams("Ret") = -1

            ' Unlike CreateAssemblyAction, this action does not catch exceptions from the base
            ' call.
            MyBase.Perform(businessObject, row, params, localOutputParams)

            Dim ret As Integer = CInt(DataHelper.ToDouble(localOutputParams("Ret")))
            Dim err As String = ""

            ' A value of 0 means success, 1 an existing company and 2 a creation error. Any other
            ' value, including the seeded -1 if Ret is never written, leaves err empty, and
            ' Perform returns without an exception.
            Select Case ret
                Case 0
                    err = ""
                Case 2
                    err = "Error occured during creating the new company. See Error Log for details."
                Case 1
                    err = "The company already exists"
            End Select

            If (err <> "") Then
                Throw New StoredProcedureException(err)
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Saves the employee's pay details, then runs the payroll stored procedure for the row's
    ''' employee and pay period, returning the computed amounts through outputParams.
    ''' </summary>
    <Action("CreatePayroll")> _
    Public Class CreatePayrollAction
        Inherits StoredProcedureCall

        ''' <summary>
        ''' Sent to the procedure as IsCreate; it stays True unless a caller sets CreatePayrollItem
        ''' to False before Perform.
        ''' </summary>
        Private m_CreatePayrollItem As Boolean = True

        Public Sub New()
            IsAcceptAction = True
            HideAcceptButton = True
        End Sub

        Public Property CreatePayrollItem() As Boolean
            Get
                Return m_CreatePayrollItem
            End Get
            Set(ByVal value As Boolean)
                m_CreatePayrollItem = value
            End Set
        End Property

        Public Overrides Sub Perform(ByVal businessObject As IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)

            ' The first parameter set carries the employee's pay settings. EmployeeID is converted
            ' to a string, while the other values go in as the row holds them.
            Dim localSets As New FilterSet
            localSets("CompanyID") = row("CompanyID")
            localSets("DivisionID") = row("DivisionID")
            localSets("DepartmentID") = row("DepartmentID")
            localSets("EmployeeID") = row("EmployeeID").ToString()
            localSets("PayType") = row("PayType")
            localSets("PayFrequency") = row("PayFrequency")
            localSets("Salary") = row("Salary")
            localSets("HourlyRate") = row("HourlyRate")
            localSets("CommissionCalc") = row("CommissionCalc")
            localSets("ComissionPerc") = row("ComissionPerc")
            localSets("OvertimeRate") = row("OvertimeRate")
            localSets("LastHours") = row("LastHours")

            ' The employee details are saved through the business object's SaveEmployeeDetails
            ' action before the payroll call. The same set is then cleared and reused for the
            ' second call.
            businessObject.PerformAction("SaveEmployeeDetails", row, localSets)
            localSets.Clear()

            ' outputParams is ByRef, so a set created here reaches the caller. An existing set
            ' keeps its other entries, but the keys below are reset to 0.0.
            If (outputParams Is Nothing) Then
                outputParams = New EnterpriseCommon.Core.FilterSet()
            End If

            localSets("CompanyID") = row("CompanyID")
            localSets("DivisionID") = row("DivisionID")
            localSets("DepartmentID") = row("DepartmentID")
            localSets("EmployeeID") = row("EmployeeID").ToString()
            localSets("PayrollDate") = row("PayrollDate")
            localSets("StartDate") = row("StartDate")
            localSets("EndDate") = row("EndDate")
            ' The caller's additionalParams are never read; only these row values and the IsCreate
            ' flag reach the base call.
            localSets("IsCreate") = m_CreatePayrollItem
            outputParams("PreTax") = 0.0
            outputParams("YTDGross") = 0.0
            outputParams("Gross") = 0.0
            outputParams("AGI") = 0.0
            outputParams("FICA") = 0.0
            outputParams("FICAER") = 0.0
            outputParams("FIT") = 0.0
            outputParams("FUTA") = 0.0
            outputParams("StateTax") = 0.0
            outputParams("CountyTax") = 0.0
            outputParams("CityTax") = 0.0
            outputParams("FICAMed") = 0.0
            outputParams("SUTA") = 0.0
            outputParams("SIT") = 0.0
            outputParams("SDI") = 0.0
            outputParams("LUI") = 0.0

            outputParams("Additions") = 0.0
            outputParams("Commission") = 0.0
            outputParams("Deductions") = 0.0
            outputParams("NetPay") = 0.0
            outputParams("RegularHours") = 0.0
            outputParams("OvertimeHours") = 0.0
            outputParams("OvertimeRate") = 0.0
            outputParams("HourlyRate") = 0.0

            ' The base Perform receives the same outputParams instance the caller holds, with
            ' every payroll amount and hours field starting at 0.0.
            MyBase.Perform(businessObject, row, localSets, outputParams)

        End Sub
    End Class


    ''' <summary>
    ''' Toggles the row's Memorize flag through the Memorize field handler. The Title always names
    ''' the next click's effect.
    ''' </summary>
    <Action("MemorizeAction")> _
    Public Class MemorizeAction
        Inherits BaseAction

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Unlike the BaseAction defaults, this action reports both OnDB and IsCallBack as True.
        ''' </summary>
        Public Overrides ReadOnly Property OnDB() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IsCallBack() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function ShouldEnable(ByVal businessObject As IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
            ' Reading Memorize here needs the column to exist, because the DataRow indexer throws
            ' otherwise. DBNull counts as not memorized, so a row with no value yet shows
            ' "Memorize".
            Title = IIf((Not IsDBNull(row("Memorize")) AndAlso CBool(row.Item("Memorize"))), "Unmemorize", "Memorize").ToString()
            Return True
        End Function

        Public Overrides Sub Perform(ByVal businessObject As IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)
            Diag.Assert(Not StringHelper.Nihil(Name), "Name not specified")
            ' Checks that the row comes from businessObject's DataSet, the object whose
            ' ForceChange and Flush run next.
            Diag.Assert(row.Table.DataSet Is businessObject.DataSet, "row from a table not from businessObject's DataSet")
            Diag.Assert(row.Table.Columns.Contains("Memorize"), "object doesn't contain Memorize field")

            ' The state is read before ForceChange so that Title can be set from the value before
            ' the toggle. A row holding DBNull or False gives "Unmemorize", and one holding True
            ' gives "Memorize".
            Dim memorized As Boolean = (Not IsDBNull(row("Memorize")) AndAlso CBool(row.Item("Memorize")))
            ' The Memorize handler toggles the flag (DBNull becomes True) and stores it.
            businessObject.ForceChange(row, "Memorize")
            businessObject.Flush()
            Title = IIf(memorized, "Memorize", "Unmemorize").ToString()
        End Sub
    End Class


    ''' <summary>
    ''' Does no work when performed and keeps every BaseAction default, such as OnDB False and
    ''' NeedRebind True.
    ''' </summary>
    <Action("Nothing")> _
    Public Class NothingAction
        Inherits BaseAction
        Public Sub New()
        End Sub
        Public Overloads Overrides Sub Perform(ByVal businessObject As IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)
        End Sub
    End Class

End Namespace
