' Posts a bank reconciliation, writing a reconciliation summary built from the current row before
' the normal posting step. ShouldEnable adds a BankID requirement to the inherited checks. Perform
' calls SaveReconciliationSummary ahead of PostAction.Perform, which then saves edits, runs the
' posting procedure and refills the object.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseClient.Modules

Namespace Actions

    <Action("PostBankReconciliation")> Public Class PostBankReconciliationAction
        Inherits PostAction

        Public Overrides Function ShouldEnable(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
            If Not MyBase.ShouldEnable(businessObject, row) Then
                Return False
            End If
            ' The table must have a BankID column. A null BankID or the placeholder "DEFAULT"
            ' keeps the action disabled even when every inherited check passes.
            If Not IsDBNull(row("BankID")) AndAlso _
                row("BankID").ToString() <> "DEFAULT" Then 'this column should be NOT null
                Return True
            Else
                Return False
            End If

        End Function

        Public Overrides Sub Perform(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)
            ' The summary procedure runs first, so it receives the row's in-memory values before
            ' PostAction.Perform calls Update and Fill.
            SaveReconciliationSummary(businessObject, row)
            MyBase.Perform(businessObject, row, additionalParams, outputParams)
        End Sub

        Private Sub SaveReconciliationSummary(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow)
            Dim parameterDictionary As FilterSet
            ' Entries are added to the copy returned by Clone, not to SessionFilters itself, so
            ' the session-wide filters are combined with the row values for this one call only.
            parameterDictionary = businessObject.DataPump.SessionFilters.Clone
            ' Row values are passed through unchanged, DBNull included. Several columns are
            ' renamed for the procedure: BankRecEndDate becomes BankRecCutoffDate and TotalCredits
            ' becomes BankRecCreditTotal. Every listed column must exist in the row's table.
            parameterDictionary.Add("GLBankAccount", row("GLBankAccount"))
            parameterDictionary.Add("CurrencyID", row("CurrencyID"))
            parameterDictionary.Add("CurrencyExchangeRate", row("CurrencyExchangeRate"))
            parameterDictionary.Add("BankRecCutoffDate", row("BankRecEndDate"))
            parameterDictionary.Add("BankRecEndingBalance", row("BankRecEndingBalance"))
            parameterDictionary.Add("BankRecServiceCharge", row("BankRecServiceCharge"))
            parameterDictionary.Add("GLServiceChargeAccount", row("GLServiceChargeAccount"))
            parameterDictionary.Add("BankRecIntrest", row("BankRecIntrest"))
            parameterDictionary.Add("GLInterestAccount", row("GLInterestAccount"))
            parameterDictionary.Add("BankRecAdjustment", row("BankRecAdjustment"))
            parameterDictionary.Add("GLAdjustmentAccount", row("GLAdjustmentAccount"))
            parameterDictionary.Add("BankRecOtherCharges", row("BankRecOtherCharges"))
            parameterDictionary.Add("GLOtherChargesAccount", row("GLOtherChargesAccount"))
            parameterDictionary.Add("BankRecCreditTotal", row("TotalCredits"))
            parameterDictionary.Add("BankRecDebitTotal", row("TotalDebits"))
            parameterDictionary.Add("BankRecCreditOS", row("CreditsOS"))
            parameterDictionary.Add("BankRecDebitOS", row("DebitsOS"))
            parameterDictionary.Add("BankRecStartingBalance", row("StartingBankBalance"))
            parameterDictionary.Add("BankRecBookBalance", row("StartingBookBalance"))
            parameterDictionary.Add("BankRecDifference", row("Unreconciled"))
            parameterDictionary.Add("BankRecEndingBookBalance", row("EndBookBalance"))
            ' StartingBankBalance feeds both BankRecStartingBalance and
            ' BankRecStartingBookBalance.
            parameterDictionary.Add("BankRecStartingBookBalance", row("StartingBankBalance"))
            parameterDictionary.Add("Notes", row("BankRecNotes"))

            businessObject.DataPump.ExecuteStoredProc("enterprise.Bank_CreateReconciliationSummary", Nothing, Nothing, parameterDictionary, Nothing, businessObject.DataSet, True, 0)
        End Sub
    End Class

End Namespace
