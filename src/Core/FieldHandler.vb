' Abstract base for field handlers: subclasses supply the field names and the Handle logic, while
' the base stores the owning business object and the target table list. DB.LoadFieldHandlers
' splits TargetTable on commas and semicolons to register one instance per table.
Imports EnterpriseCommon.Meta


Namespace Core


    ''' <summary>
    ''' Base class for the column handlers.
    ''' </summary>
    ''' <remarks>
    ''' The convenience method MakeError converts the text string into
    ''' an instance of Exception.
    ''' </remarks>
    Public MustInherit Class FieldHandler
        Implements IFieldHandler


        Public MustOverride ReadOnly Property FieldNames() As String() Implements IFieldHandler.FieldNames


        ''' <summary>
        ''' Receives the changed row and the value the field held before the change.
        ''' </summary>
        Public MustOverride Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object) Implements IFieldHandler.Handle

        Public Property BusinessObject() As IBusinessObject Implements IFieldHandler.BusinessObject
            Get
                Return m_BusinessObject
            End Get
            Set(ByVal value As IBusinessObject)
                m_BusinessObject = value
            End Set
        End Property

        ''' <summary>
        ''' Only builds the exception; the caller must throw it.
        ''' </summary>
        Public Function MakeError(ByVal message As String) As System.Exception
            Return New FieldHandlerException(message)
        End Function


        Public Property TargetTable() As String Implements IFieldHandler.TargetTable
            Get
                Return m_TargetTable
            End Get
            Set(ByVal value As String)
                m_TargetTable = value
            End Set
        End Property

        Private m_BusinessObject As IBusinessObject

        ''' <summary>
        ''' Must be set before DB.LoadFieldHandlers registers the handler, which asserts it is not
        ''' Nothing.
        ''' </summary>
        Private m_TargetTable As String = Nothing
    End Class
End Namespace
