' Wraps a ValidationException together with the edit state it concerns, copying its detail
' message, problem type, table and field names, so a handler can send the error to that state.
Imports EnterpriseCommon.Validation

Namespace Edit

    <Serializable()> Public Class StateValidationException
        Inherits ValidationException

        Private m_TargetState As IDataEditState

        ''' <summary>
        ''' Restores only the base exception data, so TargetState is Nothing after deserialization.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public Sub New(ByVal ex As ValidationException, ByVal targetState As IDataEditState)
            MyBase.New(ex, ex.DetailMessage, ex.ProblemType, ex.TableName, ex.FieldNames)
            m_TargetState = targetState
        End Sub

        Public Property TargetState() As IDataEditState
            Get
                Return m_TargetState
            End Get
            Set(ByVal value As IDataEditState)
                m_TargetState = value
            End Set
        End Property

    End Class

End Namespace
