Imports EnterpriseCommon
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Validation

Namespace Core
    ''' <summary>
    ''' Ties one data set to its data pump, metadata, validation and actions.
    ''' </summary>
    Public Interface IBusinessObject
        Property DataSet() As DataSet
        Property DataPump() As IDataPump
        Property ObjectInfo() As ObjectInfo
        ReadOnly Property DataEventManager() As DataEventManager

        Property AccessPermissions() As EnterpriseCommon.Security.IAccessPermissions

        Property Validator() As IValidator

        Property Actions() As IAction()


        Property Extender() As IObjectExtender

        Property TableType() As DBTableType


        ''' <summary>
        ''' Validate all new and/or changed rows, then throws exception
        ''' if some rows failed validation (containing all validation messages)
        ''' </summary>
        Sub Validate(ByVal row As DataRow)

        ''' <summary>
        ''' tableToFill Nothing reloads the whole object. A table name reloads only that table.
        ''' </summary>
        Sub Fill(Optional ByVal tableToFill As String = Nothing)

        ''' <summary>
        ''' Reload all lookup tables
        ''' </summary>
        Sub ReloadLookupTables()

        ''' <summary>
        ''' Validate all changed rows, then persist changes to database.
        ''' Calls <c>DataEventManager.*Updating</c> events
        ''' before actual update
        ''' </summary>
        Sub Update()

        Sub Flush()

        Function IsDBAction(ByVal name As String) As Boolean

        ''' <summary>
        ''' Perform specified action on given data item, then save changes to database
        ''' </summary>
        Function PerformAction(ByVal name As String, ByVal row As DataRow, _
         Optional ByVal additionalParams As FilterSet = Nothing, _
         Optional ByRef outputParams As FilterSet = Nothing, _
         Optional ByVal needFlush As Boolean = True) As IAction

        ''' <summary>
        ''' Return top-level table view with given name
        ''' </summary>
        Function GetDataView(ByVal masterRow As DataRow, ByVal name As String) As System.Data.DataView


        ''' <summary>
        ''' Mark row as changed (even if it isn't)
        ''' </summary>
        Sub ForceChange(ByVal row As DataRow, ByVal columnName As String)

        ''' <summary>
        ''' Has no arguments. It applies to the whole object.
        ''' </summary>
        Sub MarkAsObsolete()

        ''' <summary>
        ''' Prevents automatic validation on acting <c>AfterXXX</c> handlers
        ''' </summary>
        Property SupressValidation() As Boolean

        ''' <summary>
        ''' filter is passed as a string for the named table.
        ''' </summary>
        Sub FilterTable(ByVal tableName As String, ByVal filter As String)

    End Interface
End Namespace
