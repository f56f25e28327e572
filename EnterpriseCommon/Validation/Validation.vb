Imports System.Runtime.Serialization
Imports EnterpriseCommon.Meta

Namespace Validation
    ''' <summary>
    ''' GetObjectData stores these values as integers, so reordering or inserting members changes
    ''' what a deserialized exception reports.
    ''' </summary>
    Public Enum ProblemType
        ''' <summary>A value cannot be converted to the column's type.</summary>
        [CType]
        ''' <summary>A column that does not allow nulls is null.</summary>
        NullValue
    End Enum

    Public Interface IValidator
        ''' <summary>Throws ValidationException naming every offending column.</summary>
        Sub Validate(ByVal row As DataRow)
    End Interface

    ''' <summary>Checks a row against its table's schema: no null where AllowDBNull is False (a DataTable enforces MaxLength itself).</summary>
    Public Class StandardValidator
        Implements IValidator

        ''' <summary>
        ''' Deleted rows are skipped, since reading a current value of a deleted row throws
        ''' DeletedRowInaccessibleException.
        ''' </summary>
        Public Sub Validate(ByVal row As DataRow) Implements IValidator.Validate
            If row.RowState = DataRowState.Deleted Then Return
            Dim table As DataTable = row.Table
            Dim nulls As New List(Of DataColumn)
            For Each c As DataColumn In table.Columns
                ' Auto-increment columns are exempt because the table fills them itself. Every
                ' offending column is collected before throwing, so a row with both CustomerID and
                ' OrderDate null yields one exception naming both.
                If Not c.AllowDBNull AndAlso Not c.AutoIncrement AndAlso IsDBNull(row(c)) Then nulls.Add(c)
            Next
            If nulls.Count > 0 Then
                Throw New ValidationException("Value required", ProblemType.NullValue, table.TableName, nulls.ToArray())
            End If
        End Sub
    End Class

    Public Class ValidatorLoader
        ''' <summary>The validator of an object: the schema checks of StandardValidator.</summary>
        Public Shared Function Load(ByVal objInfo As ObjectInfo) As IValidator
            Return New StandardValidator
        End Function
    End Class

    ''' <summary>A row failed validation; Message lists the problem, table and columns.</summary>
    <Serializable()> _
    Public Class ValidationException
        Inherits Exception

        Public Sub New(ByVal detailMessage As String, ByVal problemType As ProblemType, ByVal tableName As String, ByVal columns As DataColumn())
            ' The columns are reduced to their names before the call, so the exception holds only
            ' strings and no DataColumn objects.
            Me.New(Nothing, detailMessage, problemType, tableName, ColumnNames(columns))
        End Sub

        ' Me.New must come first in a constructor, so the names are gathered here.
        Private Shared Function ColumnNames(ByVal columns As DataColumn()) As String()
            Dim names As New List(Of String)
            ' For Each over Nothing throws NullReferenceException, so columns must be an array,
            ' though it may be empty.
            For Each c As DataColumn In columns
                names.Add(c.ColumnName)
            Next
            Return names.ToArray()
        End Function

        Public Sub New(ByVal inner As Exception, ByVal detailMessage As String, ByVal problemType As ProblemType, ByVal tableName As String, ByVal fieldNames As String())
            ' The message is built as detail (problem): table.fields. For example, "Value
            ' required", NullValue, "OrderHeader" and {"CustomerID", "OrderDate"} give "Value
            ' required (NullValue): OrderHeader.CustomerID, OrderDate". Nothing for fieldNames
            ' prints nothing after the dot, while FieldNames still returns Nothing.
            MyBase.New(String.Format("{0} ({1}): {2}.{3}", detailMessage, problemType, tableName, String.Join(", ", CType(IIf(fieldNames Is Nothing, New String() {}, fieldNames), String()))), inner)
            m_DetailMessage = detailMessage
            m_ProblemType = problemType
            m_TableName = tableName
            m_FieldNames = fieldNames
        End Sub

        ''' <summary>
        ''' This is the deserialization constructor. It reads the four keys GetObjectData writes, so
        ''' the names and types in both methods must stay in step.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
            m_DetailMessage = info.GetString("DetailMessage")
            ' The problem type travels as its integer and is cast back to the enum here.
            m_ProblemType = CType(info.GetInt32("ProblemType"), ProblemType)
            m_TableName = info.GetString("TableName")
            m_FieldNames = CType(info.GetValue("FieldNames", GetType(String())), String())
        End Sub

        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
            info.AddValue("DetailMessage", m_DetailMessage)
            info.AddValue("ProblemType", CInt(m_ProblemType))
            info.AddValue("TableName", m_TableName)
            info.AddValue("FieldNames", m_FieldNames, GetType(String()))
        End Sub

        Private ReadOnly m_DetailMessage As String
        Private ReadOnly m_ProblemType As ProblemType
        Private ReadOnly m_TableName As String
        Private ReadOnly m_FieldNames As String()

        Public ReadOnly Property DetailMessage() As String
            Get
                Return m_DetailMessage
            End Get
        End Property

        Public ReadOnly Property ProblemType() As ProblemType
            Get
                Return m_ProblemType
            End Get
        End Property

        Public ReadOnly Property TableName() As String
            Get
                Return m_TableName
            End Get
        End Property

        Public ReadOnly Property FieldNames() As String()
            Get
                Return m_FieldNames
            End Get
        End Property
    End Class
End Namespace
