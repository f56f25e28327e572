' Prepares a bank reconciliation form. Before the business object is filled, it runs the stored
' procedure enterprise.BankReconciliation_Prepare to get the starting, book and period balances
' and the period credit and debit totals. After filling, it writes those figures and the
' reconciliation date range into the first row of the first table. When that table has no row, it
' makes them column defaults for a row added later. Filling and Filled share their results through
' the public balance fields and the two private dates, so Filling must run first on the same
' instance.
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Core
Namespace Extenders
    <ObjectExtender("BankRecPrepareExtender")> _
Public Class BankRecPrepareExtender
        Inherits DefaultObjectExtender

        Private m_TargetTable As String

        ''' <summary>
        ''' In this class only StartingBookBalance, AdjBookBalance, PeriodBalance, TotalCredits and
        ''' TotalDebits are assigned; the other fields keep their initial 0.
        ''' </summary>
        Public StartingBookBalance As Double = 0
        Public StartingBankBalance As Double = 0
        Public TotalCredits As Double = 0
        Public TotalDebits As Double = 0
        Public AdjBookBalance As Double = 0
        Public DebitsOS As Double = 0
        Public CreditsOS As Double = 0
        Public BankBalance As Double = 0
        Public StatementBalance As Double = 0
        Public Unreconciled As Double = 0
        Public EndBookBalance As Double = 0
        Public CreditsCleared As Double = 0
        Public DebitsCleared As Double = 0
        Public PeriodBalance As Double = 0

        ''' <summary>
        ''' Reconciliation period: by default the 30 days up to today, replaced by the loaded row's
        ''' dates where it has them.
        ''' </summary>
        Private BankRecStartDate As Date
        Private BankRecEndDate As Date

        ''' <summary>
        ''' Set the main form value
        ''' </summary>
        ''' <param name="businessObject"></param>
        Public Overrides Sub Filling(ByVal businessObject As IBusinessObject)


            ' .Date drops the time of day, so both ends are whole days.
            BankRecStartDate = DateAdd(DateInterval.Day, -30, DateTime.Now).Date
            BankRecEndDate = DateTime.Now.Date


            ' With no form filters the procedure is skipped and the balances stay 0, but Filled
            ' still writes the default dates.
            If businessObject.DataPump.FormFilters.Count = 0 Then
            Else

                Dim ReturnFilters As FilterSet

                'Retreive data correctly
                'Check if we already have the data in the dataSets otherwise go with the formfilter
                If businessObject.DataSet IsNot Nothing AndAlso businessObject.DataSet.Tables.Count > 0 AndAlso businessObject.DataSet.Tables(0).Rows.Count > 0 Then

                    Dim lookupRow As DataRow = businessObject.DataSet.Tables(0).Rows(0)

                    ' A row is already loaded, so the filters come from its primary key and its
                    ' stored GL account columns; note that the row column GLOtherChargesAccount is
                    ' passed under the name GLOtherChargeAccount.
                    ReturnFilters = FilterSet.CreateFromPrimaryKey(lookupRow)

                    ReturnFilters.Add("RefreshData", 1)
                    ReturnFilters.Add("GLBankAccount", lookupRow.Item("GLBankAccount"))
                    ReturnFilters.Add("GLInterestAccount", lookupRow.Item("GLInterestAccount"))
                    ReturnFilters.Add("GLServiceChargeAccount", lookupRow.Item("GLServiceChargeAccount"))
                    ReturnFilters.Add("GLOtherChargeAccount", lookupRow.Item("GLOtherChargesAccount"))
                    ReturnFilters.Add("GLAdjustmentAccount", lookupRow.Item("GLAdjustmentAccount"))

                    ' A DBNull date leaves the 30-day default in place.
                    If Not IsDBNull(lookupRow("BankRecStartDate")) Then
                        BankRecStartDate = CDate(lookupRow("BankRecStartDate"))
                    End If

                    If Not IsDBNull(lookupRow("BankRecEndDate")) Then
                        BankRecEndDate = CDate(lookupRow("BankRecEndDate"))
                    End If

                Else
                    ' On a first load there is no row to read accounts from, so the form filters
                    ' are sent with empty GL account values.
                    ReturnFilters = businessObject.DataPump.FormFilters.Clone()
                    ReturnFilters.Add("RefreshData", 1)

                    ReturnFilters.Add("GLBankAccount", "")
                    ReturnFilters.Add("GLInterestAccount", "")
                    ReturnFilters.Add("GLServiceChargeAccount", "")
                    ReturnFilters.Add("GLOtherChargeAccount", "")
                    ReturnFilters.Add("GLAdjustmentAccount", "")

                End If
                ' Both branches pass a date range: the row's dates or the 30-day default.
                ReturnFilters.Add("BankRecStartDate", BankRecStartDate)
                ReturnFilters.Add("BankRecEndDate", BankRecEndDate)

                ' Output values of the procedure are seeded with 0.0 and read back after the call;
                ' Result is seeded but never read here.
                Dim CustomFilter As New FilterSet

                CustomFilter.Add("StartingBalance", 0.0)
                CustomFilter.Add("BookBalance", 0.0)
                CustomFilter.Add("PeriodBalance", 0.0)
                CustomFilter.Add("PeriodCredit", 0.0)
                CustomFilter.Add("PeriodDebit", 0.0)

                CustomFilter.Add("Result", 0)


                businessObject.DataPump.ExecuteStoredProc("enterprise.BankReconciliation_Prepare", _
                        Nothing, Nothing, ReturnFilters, CustomFilter, businessObject.DataSet, True, 0)


                ' Each output falls back to 0.0 when the procedure leaves it unusable.
                StartingBookBalance = DataHelper.ToDouble(CustomFilter("StartingBalance"), 0.0)
                AdjBookBalance = DataHelper.ToDouble(CustomFilter("BookBalance"), 0.0)
                PeriodBalance = DataHelper.ToDouble(CustomFilter("PeriodBalance"), 0.0)

                TotalCredits = DataHelper.ToDouble(CustomFilter("PeriodCredit"), 0.0)
                TotalDebits = DataHelper.ToDouble(CustomFilter("PeriodDebit"), 0.0)

            End If
            MyBase.Filling(businessObject)
        End Sub


        Public Overrides Sub Filled(ByVal businessObject As IBusinessObject)

            MyBase.Filled(businessObject)

            ' When a row exists, each figure goes into both of its column names, for example
            ' StartingBalance and StartingBookBalance, along with the date range.
            If businessObject.DataSet.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow = businessObject.DataSet.Tables(0).Rows(0)

                row.BeginEdit()

                row.Item("StartingBalance") = StartingBookBalance
                row.Item("StartingBookBalance") = StartingBookBalance
                row.Item("AdjBookBalance") = AdjBookBalance
                row.Item("BookBalance") = AdjBookBalance
                row.Item("PeriodBalance") = PeriodBalance

                row.Item("TotalCredits") = TotalCredits
                row.Item("TotalDebits") = TotalDebits
                row.Item("PeriodCredit") = TotalCredits
                row.Item("PeriodDebit") = TotalDebits

                row.Item("BankRecStartDate") = BankRecStartDate
                row.Item("BankRecEndDate") = BankRecEndDate
                row.EndEdit()
                ' Marks the computed values as unchanged, so they are not treated as user edits of
                ' the DataSet.
                businessObject.DataSet.AcceptChanges()


                'Simulate the event fired at startup to calculate the value of StatementBalance (Statement Balance)
                businessObject.DataEventManager.Clear()
                ' Forcing a change on BankRecEndingBalance and then calling its registered field
                ' handler directly runs that handler's calculation against the row now.
                businessObject.ForceChange(row, "BankRecEndingBalance")
                businessObject.DataEventManager.FieldHandlers("BankReconciliation.BankRecEndingBalance").Handle(row, Nothing)
            Else
                ' No row yet: the values become column defaults for the new row. Cleared amounts
                ' start at 0.0 and outstanding amounts at the full period totals.
                Dim table As DataTable = businessObject.DataSet.Tables(0)
                table.Columns("StartingBookBalance").DefaultValue = StartingBookBalance
                table.Columns("AdjBookBalance").DefaultValue = AdjBookBalance
                table.Columns("PeriodBalance").DefaultValue = PeriodBalance

                table.Columns("TotalCredits").DefaultValue = TotalCredits
                table.Columns("TotalDebits").DefaultValue = TotalDebits

                table.Columns("CreditsCleared").DefaultValue = 0.0
                table.Columns("CreditsOS").DefaultValue = TotalCredits
                table.Columns("DebitsCleared").DefaultValue = 0.0
                table.Columns("DebitsOS").DefaultValue = TotalDebits

                table.Columns("PeriodCredit").DefaultValue = TotalCredits
                table.Columns("PeriodDebit").DefaultValue = TotalDebits

                table.Columns("BankRecStartDate").DefaultValue = BankRecStartDate
                table.Columns("BankRecEndDate").DefaultValue = BankRecEndDate

            End If

        End Sub

    End Class

End Namespace
