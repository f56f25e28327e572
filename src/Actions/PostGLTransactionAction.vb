' Posts a general-ledger transaction through the inherited stored-procedure call. The constructor
' marks it as an accept action and names @PostingResult as the message parameter. ShouldEnable
' rejects placeholder keys and already-posted transactions. Perform saves edits, seeds the output
' parameters, runs the call and refills the object.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseClient.Modules

Namespace Actions

    <Action("PostGLTransaction")> Public Class PostGLTransactionAction
        Inherits StoredProcedureCall

        Public Sub New()
            Me.IsAcceptAction = True
            Me.HideAcceptButton = True
            Me.MessageParameter = "@PostingResult"
        End Sub

        Public Overrides Function ShouldEnable(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
            ' Action may not be performed on new records
            If Not (MyBase.ShouldEnable(businessObject, row)) Then
                Return False
            End If

            ' Unlike PostAction, only CompanyID, DivisionID and DepartmentID are skipped, so
            ' underscore-prefixed key columns are also tested for "DEFAULT".
            For Each column As System.Data.DataColumn In row.Table.PrimaryKey
                Select Case column.ColumnName
                Case "CompanyID", "DivisionID", "DepartmentID"
                    Continue For
                    Case Else
                        If column.DataType Is GetType(String) Then
                            If Not IsDBNull(row(column)) AndAlso row(column).ToString = "DEFAULT" Then
                                Return False
                            End If
                        End If
                End Select
            Next

            ' GLTransactionPostedYN is read without a Contains check, so the table must carry that
            ' column.
            If Not IsDBNull(row("GLTransactionPostedYN")) AndAlso _
                    Convert.ToBoolean(row("GLTransactionPostedYN")) Then
                Return False
            End If

            Return True
        End Function

        Public Overrides Sub Perform(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, _
                    ByVal row As System.Data.DataRow, _
                    Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, _
                    Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)

            businessObject.Update()
            ' outputParams is ByRef and replaced outright, so any set the caller passed is
            ' discarded and the caller receives this one instead. PostingResult starts as "",
            ' DisbalanceAmount as the Double 0.0 and IsValid as the Integer 0.
            outputParams = New FilterSet()
            outputParams.Add("PostingResult", "")
            outputParams.Add("DisbalanceAmount", 0.0)
            outputParams.Add("IsValid", 0)
            MyBase.Perform(businessObject, row, additionalParams, outputParams)
            businessObject.Fill(Nothing)
        End Sub

    End Class

End Namespace
