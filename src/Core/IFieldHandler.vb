Imports EnterpriseCommon

Namespace Core
    ''' <summary>
    ''' Class implementing this interface is called in three cases:
    ''' <list type="bullet">
    ''' <item>After row retrieving from database when one of its <c>FieldNames</c> is in filter</item>
    ''' <item>After row retrieving from database when it is going to be edited</item>
    ''' <item>On OnBeforeEdit phase when value of one of its <c>FieldNames</c> was changed by user</item>
    ''' </list>
    ''' </summary>
    Public Interface IFieldHandler
        ''' <summary>
        ''' Array of column names which can be in filter or be changed by user
        ''' </summary>
        ReadOnly Property FieldNames() As String()

        ''' <summary>
        ''' TargetTable and BusinessObject say where Handle applies its changes.
        ''' </summary>
        Property TargetTable() As String
        Property BusinessObject() As IBusinessObject

        ''' <summary>
        ''' Handle changes overwriting current (old) value in row.
        ''' Attention: if handler is called from OnBeforeAdd or OnBeforeEdit
        ''' phase, data updating will not occur until these phases end normally
        ''' </summary>
        ''' <param name="row">Row which should be checked for possible changes</param>
        ''' <param name="oldValue">Old value of column which triggered the event</param>
        Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
    End Interface
End Namespace
