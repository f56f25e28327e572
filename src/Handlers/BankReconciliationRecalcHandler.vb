' Recomputes a bank reconciliation header row. Handle first totals the cleared credit and debit
' detail rows, multiplying each amount by its exchange rate. It stores those totals and the
' outstanding remainders, then derives the book, bank, statement and unreconciled balances from
' them. Null numeric values count as zero through DataHelper.ToCurrency.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Util

Namespace Handlers

    <FieldHandler("BankReconciliationRecalc")> Public Class BankReconciliationRecalcHandler
        Inherits FieldHandler

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                Return New String() {"BankRecEndingBalance", "BankRecIntrest", "BankRecServiceCharge", "BankRecOtherCharges", "BankRecAdjustment"}
            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object)
            ' These two calls must come first because BankBalance below reads the CreditsOS and
            ' DebitsOS values they write.
            SetClearedCredit(row, Me.GetClearedCredits(row))
            SetClearedDebit(row, Me.GetClearedDebits(row))
            ' Example: starting 1000, period 200, interest 5, service charge 10, other charges 0
            ' and adjustment 0 give 1195.
            row("AdjBookBalance") = DataHelper.ToCurrency(row("StartingBalance"), 0) + DataHelper.ToCurrency(row("PeriodBalance"), 0) + DataHelper.ToCurrency(row("BankRecIntrest"), 0) - DataHelper.ToCurrency(row("BankRecServiceCharge"), 0) - DataHelper.ToCurrency(row("BankRecOtherCharges"), 0) - DataHelper.ToCurrency(row("BankRecAdjustment"), 0)
            ' Continuing the example, DebitsOS 50 and CreditsOS 30 give 1195 + 50 - 30 = 1215.
            row("BankBalance") = DataHelper.ToCurrency(row("AdjBookBalance"), 0) + DataHelper.ToCurrency(row("DebitsOS"), 0) - DataHelper.ToCurrency(row("CreditsOS"), 0)
            row("StatementBalance") = DataHelper.ToCurrency(row("BankRecEndingBalance"), 0)
            ' The absolute difference never goes negative; with a statement balance of 1200 the
            ' example gives 15.
            row("Unreconciled") = Math.Abs(DataHelper.ToCurrency(row("BankBalance"), 0) - DataHelper.ToCurrency(row("StatementBalance"), 0))
            ' Uses the same terms as AdjBookBalance, so the two hold the same value after this
            ' method.
            row("EndBookBalance") = DataHelper.ToCurrency(row("StartingBalance"), 0) + DataHelper.ToCurrency(row("PeriodBalance"), 0) + DataHelper.ToCurrency(row("BankRecIntrest"), 0) - DataHelper.ToCurrency(row("BankRecServiceCharge"), 0) - DataHelper.ToCurrency(row("BankRecOtherCharges"), 0) - DataHelper.ToCurrency(row("BankRecAdjustment"), 0)
            row("StartingBankBalance") = DataHelper.ToCurrency(row("StartingBalance"), 0)
        End Sub

        ''' <summary>
        ''' Stores the cleared credit total and sets CreditsOS to PeriodCredit minus it, e.g. 500 -
        ''' 120 = 380.
        ''' </summary>
        Public Sub SetClearedCredit(ByVal row As DataRow, ByVal val As Double)
            row("CreditsCleared") = val
            row("CreditsOS") = DataHelper.ToCurrency(row("PeriodCredit"), 0) - val
        End Sub

        ''' <summary>
        ''' Mirrors SetClearedCredit for debits, measured against PeriodDebit.
        ''' </summary>
        Public Sub SetClearedDebit(ByVal row As DataRow, ByVal val As Double)
            row("DebitsCleared") = val
            row("DebitsOS") = DataHelper.ToCurrency(row("PeriodDebit"), 0) - val
        End Sub

        ''' <summary>
        ''' Sums only the rows of the row's debit detail view whose BankRecCleared is non-null and
        ''' true. An amount of 100 at rate 1.2 adds 120, while a null rate counts as 0 and drops
        ''' that row's amount.
        ''' </summary>
        Private Function GetClearedDebits(ByVal row As DataRow) As Double
            Dim view As DataView = BusinessObject.GetDataView(row, "BankReconciliationDetailDebits")
            Dim d As Double = 0
            For Each v As DataRowView In view
                If Not IsDBNull(v("BankRecCleared")) AndAlso CBool(v("BankRecCleared")) Then
                    d += DataHelper.ToCurrency(v("BankRecAmount"), 0) * DataHelper.ToCurrency(v("CurrencyExchangeRate"), 0)
                End If
            Next
            Return d
        End Function

        ''' <summary>
        ''' Same rule as GetClearedDebits, applied over the credit detail view.
        ''' </summary>
        Private Function GetClearedCredits(ByVal row As DataRow) As Double
            Dim view As DataView = BusinessObject.GetDataView(row, "BankReconciliationDetailCredits")
            Dim d As Double = 0
            For Each v As DataRowView In view
                If Not IsDBNull(v("BankRecCleared")) AndAlso CBool(v("BankRecCleared")) Then
                    d += DataHelper.ToCurrency(v("BankRecAmount"), 0) * DataHelper.ToCurrency(v("CurrencyExchangeRate"), 0)
                End If
            Next
            Return d
        End Function
    End Class

End Namespace
