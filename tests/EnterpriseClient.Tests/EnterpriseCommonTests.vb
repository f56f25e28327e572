' Tests of the EnterpriseCommon library: FilterSet, plug-in loading, permissions, validation,
' fault transport and query expressions.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Discovery
Imports EnterpriseCommon.ErrorHandling
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.QueryBuilder
Imports EnterpriseCommon.Security
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Validation

<TestFixture>
Public Class EnterpriseCommonTests

    ''' <summary>
    ''' Builds three rows that differ in few columns. The first two differ only in Note (null
    ''' against "x"). The third differs from the first only in Name and Paid. A filter that tests
    ''' every column can therefore match exactly one row.
    ''' </summary>
    Private Shared Function Orders() As DataTable
        Dim t As New DataTable("Orders")
        t.Columns.Add("Name", GetType(String))
        t.Columns.Add("Qty", GetType(Integer))
        t.Columns.Add("Price", GetType(Decimal))
        t.Columns.Add("Paid", GetType(Boolean))
        t.Columns.Add("Due", GetType(Date))
        t.Columns.Add("Note", GetType(String))
        t.Rows.Add("O'Hara", 5, 2.5D, True, #3/4/2024#, DBNull.Value)
        t.Rows.Add("O'Hara", 5, 2.5D, True, #3/4/2024#, "x")
        t.Rows.Add("Smith", 5, 2.5D, False, #3/4/2024#, DBNull.Value)
        Return t
    End Function

    <Test>
    Public Sub FilterSetSqlFilterSelectsTheMatchingRow()
        ' The set holds one value of each column type, so the expected text shows how each is
        ' written: a quote inside a string is doubled, a decimal uses a point, a Boolean is lower
        ' case, a date is a quoted invariant timestamp and DBNull becomes IS NULL.
        Dim fs As New FilterSet From {{"Name", "O'Hara"}, {"Qty", 5}, {"Price", 2.5D}, {"Paid", True}, {"Due", #3/4/2024#}, {"Note", DBNull.Value}}
        Assert.AreEqual("[Name] = 'O''Hara' AND [Qty] = 5 AND [Price] = 2.5 AND [Paid] = true AND [Due] = '2024-03-04 00:00:00' AND [Note] IS NULL", fs.ToSqlFilter())
        ' Running the generated text through DataTable.Select checks that the DataTable expression
        ' engine accepts its syntax. Only the first row matches, because the second has a Note and
        ' the third has another name.
        Dim found As DataRow() = Orders().Select(fs.ToSqlFilter())
        Assert.AreEqual(1, found.Length)
        ' The matched row has the null Note, so IS NULL was applied as a null test and not as an
        ' equality.
        Assert.AreEqual(DBNull.Value, found(0)("Note"))
    End Sub

    <Test>
    Public Sub FilterSetJaggedRoundTripKeepsTypesAndEquality()
        ' Every entry has a different runtime type, plus DBNull and Nothing, so the jagged string
        ' array must carry each value's type along with its text for the round trip to succeed.
        Dim fs As New FilterSet From {{"I", 0}, {"D", 0.5}, {"M", 1.25D}, {"S", "a;b"}, {"B", True}, {"T", #3/4/2024 10:30:00 AM#},
                                      {"G", Guid.NewGuid()}, {"N", DBNull.Value}, {"Z", Nothing}}
        Dim back As FilterSet = FilterSet.CreateFromJaggedArray(fs.ToJaggedArray())
        ' Both equality and hash code must match for a restored set to stand in for the original
        ' as a dictionary key.
        Assert.AreEqual(fs, back)
        Assert.AreEqual(fs.GetHashCode(), back.GetHashCode())
        ' Integer 0 and Decimal 1.25 must come back as those types, not as strings or Double.
        Assert.IsInstanceOf(Of Integer)(back("I"))
        Assert.IsInstanceOf(Of Decimal)(back("M"))
        ' A key stored with Nothing comes back present with a Nothing value. Only ContainsKey
        ' tells it apart from an absent key, since indexing a missing key also gives Nothing.
        Assert.IsTrue(back.ContainsKey("Z") AndAlso back("Z") Is Nothing)
        Assert.IsNull(back("Missing"))

        Dim copy As FilterSet = back.Clone()
        copy("I") = 1
        Assert.AreNotEqual(back, copy)
        Assert.AreEqual(0, back("I"))
    End Sub

    <Test>
    Public Sub ObjectLoaderCreatesAndConfiguresAnActionOfTheProgram()
        ' DB registers the program's assembly before it looks anything up.
        DB.IsAccessible("Order")
        ' The StoredProcedureCall properties arrive as strings: "true" must become Boolean and
        ' "EditView" the enum value. CommandTimeout is given "abc", and the test expects the
        ' action to keep "30" instead.
        Dim spc As New ObjectDescriptor With {.Name = "StoredProcedureCall", .Properties = {
            New ObjectProperty With {.Name = "Name", .Value = "Post"},
            New ObjectProperty With {.Name = "StoredProcedureName", .Value = "enterprise.Order_Post"},
            New ObjectProperty With {.Name = "Hidden", .Value = "true"},
            New ObjectProperty With {.Name = "TableType", .Value = "EditView"},
            New ObjectProperty With {.Name = "CommandTimeout", .Value = "abc"}}}
        ' The two descriptors load as two actions in order. PrintAction has no properties set, yet
        ' it must still load.
        Dim actions As IAction() = New ObjectLoader(Of IAction)("action").LoadObjects({spc, New ObjectDescriptor With {.Name = "PrintAction"}})
        Dim a As EnterpriseClient.Actions.StoredProcedureCall = CType(actions(0), EnterpriseClient.Actions.StoredProcedureCall)
        Assert.AreEqual("Post", a.Name)
        Assert.AreEqual("enterprise.Order_Post", a.StoredProcedureName)
        Assert.IsTrue(a.Hidden)
        Assert.AreEqual(DBTableType.EditView, a.TableType)
        Assert.AreEqual("30", a.CommandTimeout)
        Assert.AreEqual(2, actions.Length)
        ' A descriptor naming no known action makes LoadObjects throw InvalidOperationException
        ' rather than skip it.
        Assert.Throws(Of InvalidOperationException)(Sub() Call New ObjectLoader(Of IAction)("action").LoadObjects({New ObjectDescriptor With {.Name = "NoSuchAction"}}))
    End Sub

    <Test>
    Public Sub PermissionLoaderFollowsTheStoredPermissions()
        ' SessionData.ActiveInstance is shared by the whole run. The login flag and permissions
        ' are saved here and restored in Finally, so later tests keep the session they expect.
        Dim s As SessionData = SessionData.ActiveInstance
        Dim savedLoggedIn As Boolean = s.LoggedIn
        Dim savedPermissions As IDictionary(Of String, Boolean) = s.Permissions
        Try
            s.LoggedIn = False
            ' With no login every load is refused, even for an object the permissions below grant.
            Assert.Throws(Of AccessDeniedException)(Sub() PermissionLoader.Load(New ObjectInfo With {.Name = "Order"}))
            s.LoggedIn = True
            ' A True entry gives update rights and a False entry read-only access. An object
            ' absent from the map is refused, as the Vendor load shows.
            s.Permissions = New Dictionary(Of String, Boolean) From {{"Order", True}, {"Customer", False}}
            Assert.IsTrue(PermissionLoader.Load(New ObjectInfo With {.Name = "Order"}).CanUpdate)
            Dim ro As IAccessPermissions = PermissionLoader.Load(New ObjectInfo With {.Name = "Customer"})
            Assert.IsTrue(ro.CanSelect)
            ' Read-only means selecting is allowed, while update, row delete and row update are
            ' all refused, whatever the row (Nothing here).
            Assert.IsFalse(ro.CanUpdate OrElse ro.CanDeleteRow(Nothing) OrElse ro.CanUpdateRow(Nothing))
            Assert.Throws(Of AccessDeniedException)(Sub() PermissionLoader.Load(New ObjectInfo With {.Name = "Vendor"}))
        Finally
            s.LoggedIn = savedLoggedIn
            s.Permissions = savedPermissions
        End Try
    End Sub

    <Test>
    Public Sub StandardValidatorRefusesMissingValues()
        Dim t As DataTable = Orders()
        ' Making Name non-nullable gives the standard validator a required column. Row 0 has a
        ' name, so it passes.
        t.Columns("Name").AllowDBNull = False
        Dim v As IValidator = ValidatorLoader.Load(New ObjectInfo With {.Name = "Order"})
        v.Validate(t.Rows(0))
        Dim row As DataRow = t.NewRow()
        ' A fresh row holds DBNull in Name, the only non-nullable column. The expected failure is
        ' NullValue, naming table Orders and just that field.
        Dim ex As ValidationException = Assert.Throws(Of ValidationException)(Sub() v.Validate(row))
        Assert.AreEqual(ProblemType.NullValue, ex.ProblemType)
        Assert.AreEqual("Orders", ex.TableName)
        Assert.AreEqual({"Name"}, ex.FieldNames)
    End Sub

    <Test>
    Public Sub SoapFaultsComeBackAsTheirOwnExceptions()
        ' Each exception goes through CreateSoapException and then UnwrapException, as a fault
        ' does between a web method and the client. It must come back as its own type with its
        ' data: the field names of a validation failure, the type of an access denial, and the
        ' message of a stored procedure error.
        Dim v As Exception = ExceptionTransport.UnwrapException(ExceptionTransport.CreateSoapException(
            New ValidationException("Value required", ProblemType.NullValue, "Orders", {New DataColumn("Name")})))
        Assert.IsInstanceOf(Of ValidationException)(v)
        Assert.AreEqual({"Name"}, CType(v, ValidationException).FieldNames)
        Assert.IsInstanceOf(Of AccessDeniedException)(ExceptionTransport.UnwrapException(
            ExceptionTransport.CreateSoapException(New AccessDeniedException("Order", AccessType.Delete, False))))
        Assert.AreEqual("no", ExceptionTransport.UnwrapException(ExceptionTransport.CreateSoapException(New StoredProcedureException("no"))).Message)
        Dim other As New InvalidCastException("x")
        ' An exception that is not a SOAP fault is returned as the very same instance.
        Assert.AreSame(other, ExceptionTransport.UnwrapException(other))
    End Sub

    <Test>
    Public Sub QueryExpressionTravelsAsXmlAndFiltersAView()
        ' The expression says Name equals a value containing an apostrophe and Note is null. After
        ' an XML round trip its text must be unchanged and still valid as a RowFilter, where it
        ' selects the single matching order.
        Dim q As QExpr = New QAnd(New QExpr() {New QEquals("Name", QExpr.WrapValue("O'Hara")), New QIsNull("Note")})
        Dim back As QExpr = SimpleXmlSerializer.Deserialize(Of QExpr)(SimpleXmlSerializer.Serialize(q))
        Assert.AreEqual(q.ToString(), back.ToString())
        Dim view As New DataView(Orders()) With {.RowFilter = back.ToString()}
        Assert.AreEqual(1, view.Count)
    End Sub
End Class
