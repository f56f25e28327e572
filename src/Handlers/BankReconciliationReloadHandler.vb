' Saves the business object and reloads it filtered to the row's bank. Nothing happens while
' BankID is null.
Imports EnterpriseClient.Core

Namespace Handlers

    <FieldHandler("BankReconciliationReload")> Public Class BankReconciliationReloadHandler
        Inherits FieldHandler

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                Return New String() {"BankID", "BankRecStartDate", "BankRecEndDate"}
            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object)

            If IsDBNull(row("BankID")) Then Exit Sub

            ' Newness and bankId are captured before BusinessObject.Update() runs, so the check
            ' below uses the values from before the save.
            Dim rowIsNew As Boolean = False
            Dim bankId As String = row("BankID").ToString()

            If row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Detached Then
                rowIsNew = True
            End If

            BusinessObject.Update()

            ' For a new row, or when no form filters exist, the form filters are rebuilt from a
            ' copy of the session filters plus BankID; otherwise Fill uses the existing form
            ' filters.
            If rowIsNew OrElse BusinessObject.DataPump.FormFilters.Count = 0 Then
                BusinessObject.DataPump.FormFilters = BusinessObject.DataPump.SessionFilters.Clone()
                BusinessObject.DataPump.FormFilters.Add("BankID", bankId)
            End If

            BusinessObject.Fill(Nothing)
        End Sub
    End Class

End Namespace
