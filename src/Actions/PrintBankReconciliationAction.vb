' Prints a bank reconciliation by running the inherited stored-procedure call with a freshly
' generated BankRecID and the reconciliation figures from the current row. Perform stores a
' navigation key built from the same BankRecID, which NavigateKey then exposes, so the key must be
' read after Perform has run. ShouldEnable adds the BankID requirement to the inherited checks,
' and OnDB reports False.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseClient.Modules

Namespace Actions

    <Action("PrintBankReconciliation")> Public Class PrintBankReconciliationAction
        Inherits StoredProcedureCall

        ''' <summary>
        ''' Nothing until the first Perform. Each Perform overwrites it with the key for the newest
        ''' BankRecID.
        ''' </summary>
        Private m_NavigateKey As String

        Public Overrides ReadOnly Property OnDB() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function ShouldEnable(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
            If Not MyBase.ShouldEnable(businessObject, row) Then
                Return False
            End If
            ' As in PostBankReconciliationAction, the table must have a BankID column, and a null
            ' or "DEFAULT" value disables printing.
            If Not IsDBNull(row("BankID")) AndAlso _
                row("BankID").ToString() <> "DEFAULT" Then 'this column should be NOT null
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides ReadOnly Property NavigateKey() As String
            Get
                Return m_NavigateKey
            End Get
        End Property

        Public Overrides Sub Perform(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)
            businessObject.Update()
            ' additionalParams is ByVal. A new set stays local to this call, while a set passed in
            ' by the caller receives all the entries added below.
            If additionalParams Is Nothing Then
                additionalParams = New FilterSet()
            End If
            ' The key is built from a clone of the session filters plus the new BankRecID, and the
            ' same Guid string is sent to the procedure. The navigation key and the generated
            ' record therefore share one identifier.
            Dim bankRecKeyFilters As FilterSet = businessObject.DataPump.SessionFilters.Clone()
            bankRecKeyFilters.Add("BankRecID", System.Guid.NewGuid.ToString())
            m_NavigateKey = bankRecKeyFilters.ToCommandKey()
            additionalParams.Add("BankRecID", bankRecKeyFilters("BankRecID").ToString())
            ' The column-to-parameter mapping matches PostBankReconciliationAction except that
            ' BankRecBookBalance comes from AdjBookBalance. Values, DBNull included, are passed
            ' unchanged.
            additionalParams.Add("GLBankAccount", row("GLBankAccount"))
            additionalParams.Add("CurrencyID", row("CurrencyID"))
            additionalParams.Add("CurrencyExchangeRate", row("CurrencyExchangeRate"))
            additionalParams.Add("BankRecCutoffDate", row("BankRecEndDate"))
            additionalParams.Add("BankRecEndingBalance", row("BankRecEndingBalance"))
            additionalParams.Add("BankRecServiceCharge", row("BankRecServiceCharge"))
            additionalParams.Add("GLServiceChargeAccount", row("GLServiceChargeAccount"))
            additionalParams.Add("BankRecIntrest", row("BankRecIntrest"))
            additionalParams.Add("GLInterestAccount", row("GLInterestAccount"))
            additionalParams.Add("BankRecAdjustment", row("BankRecAdjustment"))
            additionalParams.Add("GLAdjustmentAccount", row("GLAdjustmentAccount"))
            additionalParams.Add("BankRecOtherCharges", row("BankRecOtherCharges"))
            additionalParams.Add("GLOtherChargesAccount", row("GLOtherChargesAccount"))
            additionalParams.Add("BankRecCreditTotal", row("TotalCredits"))
            additionalParams.Add("BankRecDebitTotal", row("TotalDebits"))
            additionalParams.Add("BankRecCreditOS", row("CreditsOS"))
            additionalParams.Add("BankRecDebitOS", row("DebitsOS"))
            additionalParams.Add("BankRecStartingBalance", row("StartingBankBalance"))
            additionalParams.Add("BankRecBookBalance", row("AdjBookBalance"))
            additionalParams.Add("BankRecDifference", row("Unreconciled"))
            additionalParams.Add("BankRecEndingBookBalance", row("EndBookBalance"))
            additionalParams.Add("BankRecStartingBookBalance", row("StartingBankBalance"))
            additionalParams.Add("Notes", row("BankRecNotes"))
            ' No Fill follows the inherited call. Update ran at the start, so the procedure is
            ' called after pending edits are saved.
            MyBase.Perform(businessObject, row, additionalParams, outputParams)
        End Sub

    End Class

End Namespace
