Imports EnterpriseCommon.Meta

Namespace Core
    ''' <summary>The way into the server: metadata, schema, data pumps, locks, translation and security.</summary>
    Public Interface IDataAccessor
        ''' <summary>
        ''' Both views of an object can be asked for by any alias of DBTableType: List, Master and
        ''' Table all have the value 0, so they give the same pump, and EditView, Detail and
        ''' DetailTable all give the value 1.
        ''' </summary>
        Function GetDataPump(ByVal objectName As String, ByVal type As DBTableType) As IDataPump
        ''' <summary>
        ''' The key names one record by its primary-key columns and values, as
        ''' FilterSet.CreateFromPrimaryKey builds it from a row.
        ''' </summary>
        Function GetLocker(ByVal key As FilterSet, ByVal objectName As String, ByVal tableName As String, ByVal userName As String) As ILocker
        Function GetObjectInfo(ByVal objectName As String) As ObjectInfo
        Function GetSchema(ByVal objectName As String, ByVal type As DBTableType) As DataSet
        Function GetTranslator() As ITranslator
        Function GetSecurityManager() As ISecurityManager
        Function GetObjectNames() As String()
    End Interface

    ''' <summary>Moves the data of one business object between its DataSet and the server.</summary>
    Public Interface IDataPump
        ''' <summary>
        ''' DataPumpBase keeps these three sets and SearchExpr as plain read/write properties.
        ''' </summary>
        Property SessionFilters() As FilterSet
        Property FormFilters() As FilterSet
        Property ExtraFilters() As FilterSet
        Property SearchExpr() As EnterpriseCommon.QueryBuilder.QExpr
        ReadOnly Property Filters() As FilterInfo()
        ''' <summary>
        ''' DataPumpBase creates the object on the first call for a table name, ignoring case, and
        ''' returns that same object after that. A caller can therefore set the window before
        ''' calling Fill.
        ''' </summary>
        Function GetPositionInfo(ByVal tableName As String) As PositionInfo
        ''' <summary>
        ''' Both optional arguments have defaults: lookupOnly is False and tableToFill is Nothing.
        ''' </summary>
        Sub Fill(ByVal dataSet As DataSet, Optional ByVal lookupOnly As Boolean = False, Optional ByVal tableToFill As String = Nothing)
        Sub PopulateDefaultValues(ByVal dataSet As DataSet)
        Function Update(ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet
        ''' <summary>
        ''' The commandTimeout default of Nothing is the Integer 0. The message parameter and the
        ''' output arguments come back through the ByRef parameters.
        ''' </summary>
        Function ExecuteStoredProc(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, ByRef output_args As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True, Optional ByVal commandTimeout As Integer = Nothing) As DataSet
        Function ExecuteStoredProcReturningDataSet(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, ByRef output_args As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet
    End Interface

    ''' <summary>Locks or unlocks one record for one user.</summary>
    Public Interface ILocker
        ''' <summary>
        ''' The summary gives the argument's meaning: True locks and False unlocks.
        ''' </summary>
        Function Lock(ByVal bLock As Boolean) As Boolean
    End Interface

    ''' <summary>Language codes; the names are sent as the codes.</summary>
    Public Enum SupportedLanguage
        ''' <summary>
        ''' EN is the only member, so its name is the only code that can be sent.
        ''' </summary>
        EN
    End Enum

    ''' <summary>Translates texts, labels and the Translation table of a DataSet.</summary>
    Public Interface ITranslator
        Property Language() As SupportedLanguage
        Sub Translate(ByVal ds As DataSet)
        ''' <summary>
        ''' The overload with defValue takes the text to fall back on.
        ''' </summary>
        Function Translate(ByVal objID As String) As String
        Function Translate(ByVal objID As String, ByVal defValue As String) As String
        Function GetLanguageList() As DataSet
        Function TranslateLabel(ByVal labelName As String) As String
    End Interface

    ''' <summary>Log-in, log-out and the company structure a user can log into.</summary>
    Public Interface ISecurityManager
        Function GetCompanies() As String()
        Function GetDivisions(ByVal company As String) As String()
        Function GetDepartments(ByVal company As String, ByVal division As String) As String()
        Function LogIn(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String, ByVal password As String, ByVal machine As String, ByVal ip As String) As Boolean
        Sub LogOut()
        ''' <summary>
        ''' Each entry of the result maps a name to whether it is granted.
        ''' </summary>
        Function GetPermissions(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String) As IDictionary(Of String, Boolean)
        ReadOnly Property AccessGranted() As Boolean
    End Interface
End Namespace
