' Declares a print action that reports OnDB as True. Its Perform override has an empty body, so
' performing it changes neither the business object nor the row.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core

Namespace Actions

    <Action("PrintAction")> Public Class PrintAction
        Inherits BaseAction

        Private m_NavigateUrl As String

        Public Overrides ReadOnly Property OnDB() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub Perform(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)
        End Sub

    End Class

End Namespace
