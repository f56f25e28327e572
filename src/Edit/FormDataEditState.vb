' Base for states that edit data selected by a DBDataKey. The constructor records the key and
' whether it named a new record, and either shares the parent's business object or creates one
' from the key. Accept runs Save, accepts the children, lets the subclass commit, sends the row to
' the parent for ExternalChild and ExternalLookup keys, calls OnAccept and removes this state.
' Reject only rejects the children and removes itself, and PartialAccept saves and commits but
' keeps the state in the tree. SaveDataView and ValidateRow end pending rows with validation, and
' ChildResult applies a ReturnedRow from a child to this state's row.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Validation
Imports System.Runtime.CompilerServices

Namespace Edit

    ''' <summary>
    ''' Базовый класс для состояний форм (Detail-ные состояния).
    ''' </summary>
    ''' <remarks>Отвечает за работу с Transaction</remarks>
    Friend MustInherit Class FormDataEditState
        Inherits DataEditState

#Region "Constructors"

        Private m_Key As DBDataKey
        Private m_TableType As DBTableType

        ''' <summary>
        ''' Creates an instance of the class based on <see cref="DBDataKey"/>-value.
        ''' </summary>
        ''' <param name="parent"></param>
        ''' <param name="key"></param>
        ''' <param name="inheritBusinessObject">Надо ли наследовать BusinessObject
        ''' от родительского <see cref="IDataEditState"/>?
        ''' В настоящее время требуется для создания 
        ''' <see cref="DetailDetailDataEditState"/>-объектов.</param>
        ''' <remarks></remarks>
        Protected Sub New(ByVal parent As IDataEditState, ByVal key As DBDataKey, Optional ByVal inheritBusinessObject As Boolean = False)
            ' The parent is set up first, because the business object below may be read from it.
            MyBase.New(parent) ' first call parent
            m_Key = key
            Dim tableMode As DBTableMode = DBTableMode.Existing  ' default value
            ' A new-record key opens the table in New mode; the flag is kept here so
            ' ReturnChildRow can pass it on with ExternalChild results.
            If key.IsNewRecord Then
                tableMode = DBTableMode.[New]
                m_WasNew = True
            Else
                m_WasNew = False
            End If
            If inheritBusinessObject Then
                m_BusinessObject = parent.BusinessObject
            Else
                ' создаем BusinessObject
                m_BusinessObject = DB.GetBusinessObject(m_Key.ObjectName, m_Key.FilterSet, m_Key.TableType, tableMode, Nothing)
            End If
            ' Makes sure the key's table exists in whichever business object was picked.
            Assert(m_BusinessObject.DataSet.Tables.Contains(key.TableName), "no such table <{0}> in <{1}> object", key.TableName, key.ObjectName)
        End Sub

#End Region

#Region "Helper Methods"

        ''' <summary>
        ''' Subclasses decide whether and how the saved data is written.
        ''' </summary>
        Protected MustOverride Sub CommitChanges()

#End Region

#Region "Public properties"

        Private m_BusinessObject As IBusinessObject
        Private m_WasNew As Boolean

        Public Overrides ReadOnly Property BusinessObject() As EnterpriseClient.Core.IBusinessObject
            Get
                Return m_BusinessObject
            End Get
        End Property

        Public Overrides ReadOnly Property Key() As EnterpriseClient.Edit.DBDataKey
            Get
                Return m_Key
            End Get
        End Property

        ''' <summary>
        ''' Unlike Accept, children get PartialAccept, no row goes back to the parent, and this
        ''' state stays registered.
        ''' </summary>
        Public Overrides Sub PartialAccept()
            Save()
            For Each child As IDataEditState In Children
                child.PartialAccept()
            Next
            CommitChanges()
        End Sub

        ''' <summary>
        ''' Children are accepted between Save and CommitChanges, so their results reach this row
        ''' before it is written.
        ''' </summary>
        Public Overrides Sub Accept()
            Save()
            For Each child As IDataEditState In Children
                child.Accept()
            Next
            CommitChanges()

            ' Runs after CommitChanges, so the parent receives the row as written.
            ReturnChildRow()

            OnAccept()
            ' Comes last and assumes each child already removed itself during its own Accept.
            RemoveSelf()
        End Sub

        ''' <summary>
        ''' Neither Save nor CommitChanges runs, so pending edits are not written; children are
        ''' rejected first so that no children are left when RemoveSelf asserts it.
        ''' </summary>
        Public Overrides Sub Reject()
            For Each child As IDataEditState In Children
                child.Reject()
            Next
            RemoveSelf()
        End Sub

        ''' <summary>
        ''' Index numbering is kept by the active root state, not by each state.
        ''' </summary>
        Public Overrides Sub AssignIndex(ByVal state As IDataEditState)
            RootDataEditState.ActiveInstance.AssignIndex(state)
        End Sub

        ''' <summary>
        ''' Removes this state from its parent's children and from the root's registry, and only
        ''' once it has no children.
        ''' </summary>
        Protected Sub RemoveSelf()
            Assert(Children.Length = 0, "cannot remove DataEditState with children")
            Parent.RemoveChild(Me)
            RootDataEditState.ActiveInstance.UnregisterState(Me)
        End Sub

#End Region

        ''' <summary>
        ''' Validate given DataRow. Throw <see cref="StateValidationException"></see>
        ''' on error.
        ''' </summary>
        ''' <param name="row"></param>
        ''' <remarks></remarks>
        ''' <exception cref="StateValidationException"></exception>
        Protected Sub ValidateRow(ByVal row As DataRow)
            ' Wraps the validator's error with this state, so the caller can tell which state
            ' failed.
            Try
                BusinessObject.Validator.Validate(row)
            Catch ex As ValidationException
                Throw New StateValidationException(ex, Me)
            End Try
        End Sub

        Protected Sub SaveDataView(ByVal dview As DataView)
            ' The rows are copied first, because ending an edit can change which rows the view
            ' holds while it is being walked.
            Dim rows As New List(Of DataRowView)
            For Each drv As DataRowView In dview
                rows.Add(drv)
            Next
            ' With validation suppressed, pending edits are ended without being validated.
            For Each drv As DataRowView In rows
                ' Only rows with an open edit or a new row are touched; unchanged rows are
                ' skipped.
                If drv.IsEdit OrElse drv.IsNew Then
                    If Not m_BusinessObject.SupressValidation Then
                        ValidateRow(drv.Row)
                    End If
                    drv.EndEdit()
                End If
            Next
        End Sub

#Region "Child results handling"

        Public Overrides Sub ChildResult(ByVal value As Object)
            Trace(value)
            ' special trick for handling ReturnedRows
            If TypeOf value Is ReturnedRow Then
                Dbg("handling ReturnedRow")
                ' The returned row is applied to this state's current row inside its business
                ' object.
                DirectCast(value, ReturnedRow).Apply(m_BusinessObject, RowView.Row)
            Else
                Dbg("handling child result")
                MyBase.ChildResult(value)
            End If
        End Sub

#End Region

#Region "Private methods"
        Private Sub ReturnChildRow()
            Trace()
            ' Only ExternalChild and ExternalLookup keys send a row to the parent; other modes
            ' send nothing.
            If m_Key.EditMode = EditMode.ExternalChild Then
                Dbg("returning ReturnedRow (ExternalChild)")
                Parent.ChildResult(ReturnedRow.CreateForExternalChild(RowView.Row, m_WasNew, m_Key.LookupRelationName))
            ElseIf m_Key.EditMode = EditMode.ExternalLookup Then
                Dbg("returning ReturnedRow (ExternalLookup)")
                Parent.ChildResult(ReturnedRow.CreateForExternalLookup(RowView.Row, m_Key.LookupRelationName))
            End If
        End Sub

#End Region

    End Class
End Namespace
