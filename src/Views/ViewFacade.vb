Imports EnterpriseCommon.Core
Imports EnterpriseClient.Edit
Imports EnterpriseCommon.Diagnostics

Namespace Views
    ''' <summary>
    ''' Static factory only. The private constructor prevents instances.
    ''' </summary>
    Public Class ViewFacade
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The order of checks decides the view: list pages first, then "*" or lookup tables, then
        ''' dotted lookups, then the detail root, then other tables.
        ''' </summary>
        Private Shared Function DoCreateView(ByVal editState As IDataEditState, ByVal dataMember As String) As ViewBase
            Diag.Trace(editState, dataMember)

            ' If we are working with a "list mode" version of an ERP page,
            ' always return a list mode view
            If editState.Key.TableType = DBTableType.List Then
                Diag.Dbg("returning ListModeView for table {0} of {1}", dataMember, editState.Key)
                Return New ListModeView(editState, dataMember)
            End If


            ' Delayed lookups (lookups that trigger data loading) need to be marked with a *
            Dim withDelay As Boolean = False
            ' A "*" prefix forces EditableLookupModeView even for dotted names. For example,
            ' "*AB.X" yields an EditableLookupModeView over "AB.X".
            If dataMember.StartsWith("*") Then
                dataMember = dataMember.Substring(1)
                withDelay = True
            End If

            ' Allow lookup behaviors through "TABLE.LOOKUP" notatoin
            Dim dotPos As Integer = dataMember.IndexOf(".")
            ' The table part must have at least two characters, and the dot cannot be last. For
            ' example, "AB.X" passes, while "A.X" and "AB." fail.
            Diag.Assert(dotPos < 0 OrElse _
                dotPos > 1 AndAlso dotPos < dataMember.Length - 1, _
                "Invalid table spec: '{0}'", dataMember)


            ' If the dataMember represents a lookup table,
            ' return a SingleRowModeView for that table
            If (dotPos < 0 AndAlso IsLookupTable(editState, dataMember)) OrElse withDelay Then
                Diag.Dbg("returning EditableLookupModeView for table {0} of {1}", dataMember, editState.Key)
                Return New EditableLookupModeView(editState, dataMember)
            End If


            ' If we are working with a lookup table, this indicates that we are
            ' editing the whole lookup table.
            ' Return a LookupListModeView instance to proide access to *all* loopup
            ' table entries
            If dotPos > 0 Then
                Diag.Dbg("returning LookupModeView for data member {0} for {1}", dataMember, editState.Key)
                ' Splits at the first dot, so "AB.C.D" gives masterName "AB" and lookupField "C.D".
                Dim masterName As String = dataMember.Substring(0, dotPos)
                Dim lookupField As String = dataMember.Substring(dotPos + 1)
                Return New LookupModeView(editState, masterName, lookupField)
            End If


            ' If we are working with a detail-mode object, map the root table to
            ' the appropriate SingleRowModeView
            If editState.Key.TableType = DBTableType.Detail AndAlso _
                dataMember = editState.BusinessObject.DataSet.Tables(0).TableName Then
                Diag.Dbg("returning DetailModeView for table {0} of {1}", dataMember, editState.Key)
                Return New DetailModeView(editState, dataMember)
            End If


            ' Otherwise, if the dataMember corresponds to a master table,
            ' return a DetailListModeView. Otherwise, return a DetailModeView 
            ' for the detail table
            If editState.Key.TableName <> dataMember Then
                Diag.Dbg("returning DetailListModeView for table {0} of {1}", dataMember, editState.Key)
                Return New DetailListModeView(editState, dataMember)
            End If


            ' Finally, we are left with a detail-detail (e.g. JOURNAL > TRANSACTION)
            ' table mode
            Diag.Dbg("returning DetailModeView (detail detail) for table {0} of {1}", dataMember, editState.Key)
            Return New DetailModeView(editState, dataMember)
        End Function

        Public Shared Function CreateView(ByVal editState As IDataEditState, ByVal dataMember As String) As IView
            Dim view As ViewBase = DoCreateView(editState, dataMember)
            ' Receives the caller's original string, because DoCreateView strips "*" only from its
            ' own ByVal copy.
            view.DataMember = dataMember

            Return view
        End Function

        Private Shared Function IsLookupTable(ByVal editState As IDataEditState, ByVal tableName As String) As Boolean
            Diag.Assert(Not editState.BusinessObject.ObjectInfo.GetTableInfo(tableName) Is Nothing, _
                "unable to locate table: {0}", tableName)
            Return editState.BusinessObject.ObjectInfo.GetTableInfo(tableName).IsLookup
        End Function

    End Class

End Namespace
