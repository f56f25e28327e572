Imports System.Data
Imports EnterpriseClient.Core

Namespace Handlers

    <FieldHandler("DefaultVendor")>
    Public Class DefaultVendorHandler

        Inherits FieldHandler

        ''' <summary>
        ''' Detail table used by Handle. It defaults to PaymentsDetail and can be replaced through
        ''' DetailTable before Handle runs.
        ''' </summary>
        Private m_DetailTable As String = "PaymentsDetail"

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                ' VendorID is the single field name this handler reports.
                Return New String(0) {"VendorID"}
            End Get
        End Property

        Public Property DetailTable() As String
            Get
                Return Me.m_DetailTable
            End Get
            Set(ByVal Value As String)
                Me.m_DetailTable = Value
            End Set
        End Property

        ''' <summary>
        ''' Only column defaults are set, so detail rows that already exist keep their payee and
        ''' account, and later new rows pick up the new values.
        ''' </summary>
        Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
            ' [ Pridat detail a header ]
            Dim dtDetail As DataTable = Me.BusinessObject.DataSet.Tables(Me.DetailTable)
            Dim dtHeader As DataTable = Me.BusinessObject.DataSet.Tables(Me.TargetTable)

            ' set the new default value for the PayedID column
            Dim dc As DataColumn = dtDetail.Columns("PayedID")
            ' For example, choosing vendor V200 makes every detail row added afterwards start with
            ' PayedID V200.
            dc.DefaultValue = row("VendorID")

            Dim vendorFilters As New EnterpriseCommon.Core.FilterSet()
            ' Unlike the joint-payment handler, the company, division and department come from the
            ' plain CompanyID, DivisionID and DepartmentID columns.
            vendorFilters("CompanyID") = row("CompanyID")
            vendorFilters("DivisionID") = row("DivisionID")
            vendorFilters("DepartmentID") = row("DepartmentID")
            vendorFilters("VendorID") = row("VendorID")
            vendorFilters("VendorAddress") = 0

            Dim rDS As DataSet = Me.BusinessObject.DataPump.ExecuteStoredProcReturningDataSet("enterprise.Vendor_PopulateVendorInfo", Nothing, Nothing, vendorFilters, Nothing, Nothing, True)
            Dim r As DataRow

            ' An empty or missing result skips the account step and leaves the earlier
            ' GLExpenseAccount default in place.
            If (Not rDS Is Nothing AndAlso rDS.Tables.Count > 0 AndAlso rDS.Tables(0).Rows.Count > 0) Then
                r = rDS.Tables(0).Rows(0)
                If (Not r Is Nothing) Then
                    ' Only the first returned row counts. Its GLPurchaseAccount becomes the
                    ' expense account default for new detail rows.
                    dtDetail.Columns("GLExpenseAccount").DefaultValue = r("GLPurchaseAccount")
                End If
            End If

        End Sub

    End Class

End Namespace
