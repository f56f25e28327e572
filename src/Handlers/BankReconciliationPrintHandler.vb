Imports EnterpriseClient.Core
Imports EnterpriseClient.Handlers
Imports EnterpriseCommon.Diagnostics
Imports System.Data

Namespace Handlers
''' <summary>
''' Serves as empty handler for PRINTABLE validation.
''' </summary>
''' <remarks></remarks>
<FieldHandler("BankReconciliationPrint")> _
Public Class BankReconciliationPrintHandler
    Inherits FieldHandler

    ''' <summary>
    ''' An empty list means no field change triggers Handle, and Handle does nothing anyway.
    ''' </summary>
    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {}
        End Get
    End Property

    ' use this to trap when individual row is updated...
    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)


    End Sub

End Class
End Namespace
