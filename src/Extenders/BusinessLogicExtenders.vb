' Contains several object extenders. Each is registered under an ObjectExtender attribute name and
' adjusts a business object's DataSet, either before it is filled (Filling) or after it is filled
' (Filled). Every override calls the base implementation before doing its own work. Configuration
' arrives as string properties such as TargetTable, SetValues, Name, Value and Type. These must be
' set before the hook runs, because the hooks assert that they are present. Columns and tables are
' found by name, so the column names each extender touches must exist in the loaded DataSet.
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util

Imports EnterpriseClient.Core

Namespace Extenders

''' <summary>
''' After a fill, sets DefaultValue on columns of TargetTable from a "name=value;name=value" string.
''' Rows created afterwards start with those values.
''' </summary>
<ObjectExtender("DefaultsExtender")> _
Public Class DefaultsExtender
    Inherits DefaultObjectExtender

    Private m_TargetTable As String = Nothing
    Private m_SetValues As String = Nothing

    ''' <summary>
    ''' Parsed form of m_SetValues. It is built lazily by Entries and dropped whenever SetValues
    ''' changes to a different string.
    ''' </summary>
    Private m_Entries As Dictionary(Of String, String)

    Public Overrides ReadOnly Property AppliesToList() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property TargetTable() As String
        Get
            Return m_TargetTable
        End Get
        Set(ByVal Value As String)
            m_TargetTable = Value
        End Set
    End Property

    Public Property SetValues() As String
        Get
            Return m_SetValues
        End Get
        Set(ByVal Value As String)
            ' Assigning the same string again keeps the already parsed dictionary.
            If Value <> m_SetValues Then
                m_SetValues = Value
                m_Entries = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Splits on ';', trims each setter and cuts it at the first '='. The name is trimmed, but the
    ''' value keeps everything after '='. For example, "Status = Open; Qty=1" gives Status -&gt; "
    ''' Open" (with a leading space) and Qty -&gt; "1". The pos &gt; 0 check rejects a setter with
    ''' no '=' or with an empty name. Dictionary.Add throws if the same name appears twice.
    ''' </summary>
    Private ReadOnly Property Entries() As Dictionary(Of String, String)
        Get
            If m_Entries IsNot Nothing Then Return m_Entries

            m_Entries = New Dictionary(Of String, String)

            ' m_SetValues must be non-empty here. Filled asserts this before it first reads
            ' Entries.
            Dim setters() As String = m_SetValues.Split(";"c)
            For Each setter As String In setters
                setter = setter.Trim()
                Dim pos As Integer = setter.IndexOf("=")

                Diag.Assert(pos > 0, "invalid DefaultsValue.SetValues: '{0}'; bad setter '{1}'", m_SetValues, setter)

                Dim name As String = setter.Substring(0, pos).Trim()
                Dim value As String = setter.Substring(pos + 1)

                Diag.Assert(pos > 0, "invalid DefaultsValue.SetValues: '{0}'; bad setter '{1}'", m_SetValues, setter)

                m_Entries.Add(name, value)
            Next

            Return m_Entries
        End Get
    End Property

    ''' <summary>
    ''' If the target table is not in the DataSet, the method returns without changing anything.
    ''' Otherwise each entry's text is converted to its column's DataType and stored as that
    ''' column's default.
    ''' </summary>
    Public Overrides Sub Filled(ByVal businessObject As IBusinessObject)
        Diag.Trace(businessObject)
        Diag.Dbg("target table: {0}", m_TargetTable)

        Diag.Assert(Not StringHelper.Nihil(m_TargetTable), "TargetTable not specified for DefaultsExtender")
        Diag.Assert(Not StringHelper.Nihil(m_SetValues), "SetValues not specified for DefaultsExtender")

        MyBase.Filled(businessObject)

        ' A missing table is skipped quietly. A missing column, by contrast, trips the assertion
        ' below.
        If Not businessObject.DataSet.Tables.Contains(m_TargetTable) Then Return

        Dim affectedTable As DataTable = businessObject.DataSet.Tables(m_TargetTable)
        For Each field As String In Me.Entries.Keys
            Dim setValue As String = Me.Entries(field)
            Diag.Dbg("setting {0} <- <{1}>", field, setValue)

            Diag.Assert(affectedTable.Columns.Contains(field), "unknown column {0} in table {1}", field, m_TargetTable)

            Dim column As DataColumn = affectedTable.Columns(field)
            Dim value As Object = DBNull.Value
            ' An empty value such as "Qty=" makes the column default DBNull.
            If setValue <> "" Then
                ' The invariant culture makes "1.5" parse the same way in every locale. Text that
                ' does not fit the column type makes ChangeType throw.
                value = System.Convert.ChangeType(setValue, column.DataType, Globalization.CultureInfo.InvariantCulture)
            End If

            ' DefaultValue only affects rows added later. Rows already filled keep their values.
            column.DefaultValue = value
        Next

    End Sub
End Class

''' <summary>
''' Before a fill, adds one named filter to the data pump's ExtraFilters. It is active for both list
''' and detail objects.
''' </summary>
<ObjectExtender("ExtraFilterExtender")> _
Public Class ExtraFilterExtender
    Inherits DefaultObjectExtender

    Private m_Value, m_Type, m_Name As String
    Public Overrides ReadOnly Property AppliesToList() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AppliesToDetail() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)
            m_Value = Value
        End Set
    End Property

    Public Property [Type]() As String
        Get
            Return m_Type
        End Get
        Set(ByVal Value As String)
            m_Type = Value
        End Set
    End Property

    Public Overrides Sub Filling(ByVal businessObject As IBusinessObject)
        Diag.Trace(businessObject)
        Diag.Dbg("value: {0}", m_Value)

        Diag.Assert(Not StringHelper.Nihil(m_Type), "Type not specified for ExtraFilterExtender")
        Diag.Assert(Not StringHelper.Nihil(m_Value), "Value not specified for ExtraFilterExtender")
        Diag.Assert(Not StringHelper.Nihil(m_Name), "Name not specified for ExtraFilterExtender")

        MyBase.Filling(businessObject)

        ' Type is an XSD data type name, mapped to a .NET type by XsdType.XsdDataTypeToType. This
        ' conversion uses the current culture, unlike DefaultsExtender.
        Dim v As Object = System.Convert.ChangeType(m_Value, XsdType.XsdDataTypeToType(m_Type))

        ' The set is created only when absent, so filters already placed by other code are kept
        ' and this one is added alongside them.
        If businessObject.DataPump.ExtraFilters Is Nothing Then
            businessObject.DataPump.ExtraFilters = New FilterSet
        End If

        Dim f As FilterSet = businessObject.DataPump.ExtraFilters
        f(m_Name) = v

    End Sub
End Class

''' <summary>
''' After a fill, leaves exactly one of the Period1Closed to Period14Closed columns editable: the
''' first period whose flag is not True.
''' </summary>
<ObjectExtender("PeriodCloseExtender")> _
Public Class PeriodCloseExtender
    Inherits DefaultObjectExtender

    Public Overrides Sub Filled(ByVal businessObject As IBusinessObject)
        Diag.Trace(businessObject)
        MyBase.Filled(businessObject)

        If Not businessObject.DataSet.Tables.Contains("Companies") Then Return

        Dim companiesTable As DataTable = businessObject.DataSet.Tables("Companies")
        ' Only the first Companies row decides. ReadOnly is a column setting, so the result
        ' applies to every row in the table.
        Dim companyRow As DataRow = companiesTable.Rows(0)

        Dim foundEnd As Boolean = False
        For period As Integer = 1 To 14
            Dim pClosed As String = "Period" + CStr(period) + "Closed"
            ' A period stays read-only if an editable period was already found, or if its flag is
            ' exactly True. For example, with periods 1–3 True and period 4 DBNull, only
            ' Period4Closed is editable. If all 14 flags are True, every column is read-only.
            If foundEnd OrElse Not (companyRow(pClosed) Is DBNull.Value OrElse Not companyRow(pClosed).Equals(True)) Then
                companiesTable.Columns(pClosed).ReadOnly = True
            Else
                companiesTable.Columns(pClosed).ReadOnly = False
                foundEnd = True
            End If
        Next
    End Sub
End Class

''' <summary>
''' After a fill, clears the system message and stamps the time and the current employee. If the
''' first table is empty, a new row is created from the session's company, division and department,
''' and is saved.
''' </summary>
<ObjectExtender("SystemWideMessage")> _
Public Class SystemWideMessageExtender
    Inherits DefaultObjectExtender

    Public Overrides Sub Filled(ByVal businessObject As IBusinessObject)
        MyBase.Filled(businessObject)

        If businessObject.DataSet.Tables(0).Rows.Count > 0 Then
            Dim row As DataRow = businessObject.DataSet.Tables(0).Rows(0)
            row.BeginEdit()

            row("SystemMessageAt") = DateTime.Now
            row("SystemMessageBy") = SessionData.ActiveInstance.EmployeeID
            row("SystemMessage") = DBNull.Value

            row.EndEdit()
            ' Marks the stamped row Unchanged and clears queued data events, so this edit does not
            ' show as a pending change.
            businessObject.DataSet.AcceptChanges()
            businessObject.DataEventManager.Clear()
        Else
            Dim table As DataTable = businessObject.DataSet.Tables(0)
            Dim row As DataRow = table.NewRow()
            row.BeginEdit()

            row("CompanyID") = SessionData.ActiveInstance.SessionFilters("CompanyID")
            row("DivisionID") = SessionData.ActiveInstance.SessionFilters("DivisionID")
            row("DepartmentID") = SessionData.ActiveInstance.SessionFilters("DepartmentID")
            row("SystemMessageAt") = DateTime.Now
            row("SystemMessageBy") = SessionData.ActiveInstance.EmployeeID
            row("SystemMessage") = DBNull.Value

            row.EndEdit()
            table.Rows.Add(row)
            ' A new row is saved through Update, whereas the existing-row branch only accepts its
            ' edit locally.
            businessObject.Update()
        End If
    End Sub
End Class

''' <summary>
''' After a fill, makes sure that each CustomerInformation row has a ShipToID "Same" row in
''' TargetTable. Any missing row is inserted at the top.
''' </summary>
<ObjectExtender("ShipExtender")> _
Public Class ShipExtender
    Inherits DefaultObjectExtender

    Private m_TargetTable As String

    Public Property TargetTable() As String
        Get
            Return m_TargetTable
        End Get
        Set(ByVal Value As String)
            m_TargetTable = Value
        End Set
    End Property

    Public Overrides Sub Filled(ByVal businessObject As IBusinessObject)
        Diag.Trace(businessObject)
        Diag.Dbg("target table: {0}", m_TargetTable)

        Diag.Assert(Not StringHelper.Nihil(m_TargetTable), "TargetTable not specified")

        MyBase.Filled(businessObject)

        Dim shipToTable As DataTable = businessObject.DataSet.Tables(m_TargetTable)
        Diag.Assert(shipToTable IsNot Nothing, "target table '{0}' is Nothing", m_TargetTable)
        Dim infoTable As DataTable = businessObject.DataSet.Tables("CustomerInformation")
        Diag.Assert(infoTable IsNot Nothing, "table 'CustomerInformation' is Nothing")
        ' The session filters are extended with ShipToID "Same" and a CustomerID that is
        ' overwritten for each customer in the loop.
        Dim filter As FilterSet = businessObject.DataPump.SessionFilters.Clone()
        filter.Add("CustomerID", "")
        filter.Add("ShipToID", "Same")

        ' Turning off case sensitivity lets Select match "Same" and the customer IDs regardless of
        ' letter case.
        shipToTable.CaseSensitive = False
        Dim companyID As String
        Dim divisionID As String
        Dim departmentID As String
        Dim customerID As String
        Dim row As DataRow
        For Each infoRow As DataRow In infoTable.Rows
            companyID = CStr(infoRow("CompanyID"))
            divisionID = CStr(infoRow("DivisionID"))
            departmentID = CStr(infoRow("DepartmentID"))
            customerID = CStr(infoRow("CustomerID"))
            filter("CustomerID") = customerID

            'Find ship to that is the same as the Customer
            If shipToTable.Select(filter.ToSqlFilter()).Length = 0 Then
                row = shipToTable.NewRow()
                row("CompanyID") = companyID
                row("DivisionID") = divisionID
                row("DepartmentID") = departmentID
                row("CustomerID") = customerID
                row("ShipToID") = "Same"
                shipToTable.Rows.InsertAt(row, 0)
            End If
        Next

        ' The inserted rows become Unchanged, so they are not treated as new records.
        shipToTable.AcceptChanges()
    End Sub
End Class

''' <summary>
''' After a fill, gives the main row a pricing code and ensures that TargetTable holds a row for
''' that item and code.
''' </summary>
<ObjectExtender("ItemPricingCodeExtender")> _
Public Class ItemPricingCodeExtender
    Inherits DefaultObjectExtender

    Private m_TargetTable As String

    Public Property TargetTable() As String
        Get
            Return m_TargetTable
        End Get
        Set(ByVal Value As String)
            m_TargetTable = Value
        End Set
    End Property

    Public Overrides Sub Filled(ByVal businessObject As IBusinessObject)
        Diag.Trace(businessObject)
        Diag.Dbg("target table: {0}", m_TargetTable)

        Diag.Assert(Not StringHelper.Nihil(m_TargetTable), "TargetTable not specified")

        MyBase.Filled(businessObject)

        ' With no main row, new rows start with a DBNull pricing code.
        If businessObject.DataSet.Tables(0).DefaultView.Count = 0 Then
            businessObject.DataSet.Tables(0).Columns("ItemPricingCode").DefaultValue = DBNull.Value
        Else
            Dim mainRowView As DataRowView = businessObject.DataSet.Tables(0).DefaultView(0)
            Dim pricingTable As DataTable = businessObject.DataSet.Tables(m_TargetTable)

            Diag.Assert(pricingTable IsNot Nothing, "target table '{0}' is Nothing", m_TargetTable)

            ' DBNull.ToString() returns "", so both a null code and an empty code become "Normal".
            If mainRowView("ItemPricingCode").ToString = "" Then
                mainRowView("ItemPricingCode") = "Normal"
            End If

            Dim itemPricingCode As String = "Normal"
            If Not IsDBNull(mainRowView("ItemPricingCode")) Then
                itemPricingCode = CStr(mainRowView("ItemPricingCode"))
            End If

            Dim keyValues As New Dictionary(Of String, Object)
            keyValues("CompanyID") = mainRowView("CompanyID")
            keyValues("DivisionID") = mainRowView("DivisionID")
            keyValues("DepartmentID") = mainRowView("DepartmentID")
            keyValues("ItemID") = mainRowView("ItemID")
            keyValues("ItemPricingCode") = itemPricingCode

            ' The lookup matches on company, division, department, item and pricing code. The
            ' inserted row is not accepted here, so it stays Added.
            If DataHelper.FindRowView(pricingTable.DefaultView, keyValues, False) Is Nothing Then
                Diag.Dbg("adding 'Normal' item code")
                Dim newRow As DataRow = pricingTable.NewRow()
                newRow("CompanyID") = mainRowView("CompanyID")
                newRow("DivisionID") = mainRowView("DivisionID")
                newRow("DepartmentID") = mainRowView("DepartmentID")
                newRow("ItemID") = mainRowView("ItemID")
                newRow("ItemPricingCode") = itemPricingCode

                pricingTable.Rows.InsertAt(newRow, 0)
            End If

        End If
    End Sub
End Class
End Namespace
