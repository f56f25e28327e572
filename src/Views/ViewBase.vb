Imports EnterpriseClient.Edit
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Validation
Imports EnterpriseCommon.Diagnostics

Namespace Views
    ''' <summary>
    ''' Shared base for IView adapters. It holds the edit state and table name, and derived classes
    ''' supply the capability flags and data operations.
    ''' </summary>
    Public MustInherit Class ViewBase
        Implements IView

        Public MustOverride ReadOnly Property CanInsert() As Boolean Implements IView.CanInsert
        Public MustOverride ReadOnly Property CanUpdate() As Boolean Implements IView.CanUpdate
        Public MustOverride ReadOnly Property CanDelete() As Boolean Implements IView.CanDelete
        Public MustOverride ReadOnly Property CanPage() As Boolean Implements IView.CanPage
        Public MustOverride Function AddNew(ByVal values As IDictionary) As Object Implements IView.AddNew
        Public MustOverride Sub CancelNew() Implements IView.CancelNew
        Public MustOverride Function ExecuteSelect(ByVal sortExpression As String, ByVal startRecord As Integer, ByVal maxRecords As Integer, ByRef approxRecords As Integer) As System.Collections.IEnumerable Implements IView.ExecuteSelect
        Public MustOverride Function ExecuteUpdate(ByVal keys As IDictionary, ByVal values As IDictionary) As Integer Implements IView.ExecuteUpdate
        Public MustOverride Function ExecuteDelete(ByVal keys As IDictionary) As Integer Implements IView.ExecuteDelete


        Private m_State As IDataEditState

        ''' <summary>
        ''' Leaves TableName as Nothing. It must be set before ShouldEnableField or GetDataColumns
        ''' is called.
        ''' </summary>
        Protected Sub New(ByVal state As IDataEditState)
            Me.m_State = state
        End Sub

        Protected Sub New(ByVal state As IDataEditState, ByVal tableName As String)
            Me.m_State = state
            Me.m_TableName = tableName
        End Sub

        Protected Property State() As IDataEditState
            Get
                Return Me.m_State
            End Get
            Set(ByVal Value As IDataEditState)
                Me.m_State = Value
            End Set
        End Property

        Private m_TableName As String
        Protected Property TableName() As String
            Get
                Return Me.m_TableName
            End Get
            Set(ByVal Value As String)
                Me.m_TableName = Value
            End Set
        End Property

        ''' <summary>
        ''' Checks run cheapest first, and any single one hides the field. Only columns that pass
        ''' all of them are editable.
        ''' </summary>
        Public Overridable Function ShouldEnableField(ByVal fieldName As String) As Boolean Implements IView.ShouldEnableField
            Dim table As DataTable = _
                Me.m_State.BusinessObject.DataSet.Tables(Me.m_TableName)
            Diag.Assert(Not table Is Nothing, _
                "table {0} not found", Me.m_TableName)

            Dim col As DataColumn = table.Columns(fieldName)
            Diag.Assert(Not col Is Nothing, _
                "column {0} not found in table {1}", fieldName, Me.m_TableName)

            ' Do not show read-only fields (otherwise Update() will generate an exception).
            ' In addition to explicit read-only or auto-increment fields we hide document number fields
            ' so document numbers are not editable.
            If col.ReadOnly OrElse col.AutoIncrement OrElse DocNumberInfo.IsDocNumberColumn(col) Then
                Return False
            End If

            ' Some fields are not editable in single document mode
            If Not EditableColumns.IsEditableColumn(col) Then
                Return False
            End If

            ' Intentionally hide CompanyID, DivisionID and DepartmentID fields:
            ' In 99% of the cases, corresponding values need to be hidden and set automatically
            ' from user-options.
            ' Those fields are certainly found on document tables.
            ' Unfortunately, however, BOL handles these fields differently on BOs and
            ' lookup tables. In BOs, CompanyID is handled at db-level via user-options and
            ' default column values, but in lookup tables, the CompanyID is actually controlled
            ' by BOL according which company and/or division the lookup table belongs to.
            If col.ColumnName = "CompanyID" OrElse col.ColumnName = "DivisionID" OrElse col.ColumnName = "DepartmentID" Then
                Return False
            End If

            Return True
        End Function

        Private m_DataMember As String
        ''' <summary>
        ''' Holds the data member exactly as passed to ViewFacade.CreateView, including any "*"
        ''' prefix or "TABLE.LOOKUP" form. It is Nothing until DataMember is set.
        ''' </summary>
        Public ReadOnly Property Name() As String Implements IView.Name
            Get
                Return Me.m_DataMember
            End Get
        End Property

        ''' <summary>
        ''' Returns a new array, so callers may reorder it without affecting the table. The
        ''' DataColumn objects themselves are the table's own, and columns hidden by
        ''' ShouldEnableField are included.
        ''' </summary>
        Public Function GetDataColumns() As System.Data.DataColumn() Implements IView.GetDataColumns
            Dim table As DataTable = Me.m_State.BusinessObject.DataSet.Tables(Me.m_TableName)
            Dim result(table.Columns.Count - 1) As DataColumn
            table.Columns.CopyTo(result, 0)
            Return result
        End Function

        Public WriteOnly Property DataMember() As String
            Set(ByVal Value As String)
                Me.m_DataMember = Value
            End Set
        End Property

    End Class

End Namespace
