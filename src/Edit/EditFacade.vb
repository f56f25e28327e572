Imports System.Runtime.CompilerServices
Imports EnterpriseClient.Core
Imports EnterpriseCommon
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Validation

Namespace Edit

#Region "Class EditableColumns"

    ''' <summary>
    ''' Static helpers for a per-column editable flag, kept in the column's ExtendedProperties under
    ''' the key "NonEditable".
    ''' </summary>
    Public Class EditableColumns
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Проверяет, является ли column редактируемым
        ''' </summary>
        ''' <param name="column"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' По-умолчанию все колонки в DataSet-е являются
        ''' редактируемыми; установка расширенного свойства "NonEditable"
        ''' позволяет пометить отдельную колонку как нередактируемую.
        ''' </remarks>
        Public Shared Function IsEditableColumn(ByVal column As DataColumn) As Boolean
            ' A missing entry comes back as Nothing, so every column counts as editable until one
            ' of the Mark methods has run on it.
            Dim extProperty As Object = column.ExtendedProperties("NonEditable")
            If extProperty Is Nothing Then
                Return True
            Else
                ' The stored value goes through CBool, so only values convertible to Boolean may
                ' be put under this key.
                Return Not CBool(extProperty)
            End If
        End Function

        ''' <summary>
        ''' Помечает колонку как нередактируемую
        ''' </summary>
        ''' <param name="column"></param>
        ''' <remarks></remarks>
        Public Shared Sub MarkNonEditableColumn(ByVal column As DataColumn)
            column.ExtendedProperties("NonEditable") = True
        End Sub

        ''' <summary>
        ''' Помечает колонку как редактируемую
        ''' </summary>
        ''' <param name="column"></param>
        ''' <remarks></remarks>
        Public Shared Sub MarkEditableColumn(ByVal column As DataColumn)
            ' Stores False rather than removing the entry; IsEditableColumn treats both the same
            ' way.
            column.ExtendedProperties("NonEditable") = False
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Static entry point to the state tree. Every member reads RootDataEditState.ActiveInstance at
    ''' call time, so it always works on whichever root is active at that moment.
    ''' </summary>
    Public Class EditFacade
        Private Sub New()
        End Sub

#Region "Public interface"

        ''' <summary>
        ''' Корень дерева состояний.
        ''' </summary>
        Public Shared ReadOnly Property Root() As IDataEditState
            Get
                Return RootDataEditState.ActiveInstance
            End Get
        End Property

        ''' <summary>
        ''' Проверяет, является ли объект состояний корнем.
        ''' </summary>
        ''' <param name="state"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IsRoot(ByVal state As IDataEditState) As Boolean
            ' Checks the runtime type only; Nothing gives False.
            Return TypeOf state Is RootDataEditState
        End Function

        ''' <summary>
        ''' Рекурсивное получение объекта состояний по его индексу.
        ''' </summary>
        ''' <param name="index"></param>
        ''' <returns></returns>
        ''' <remarks>Реализуется через корневой объект и 
        ''' <seealso cref="RootDataEditState.GetStateByIndex"/></remarks>
        Public Shared Function GetStateByIndex(ByVal index As Integer) As IDataEditState
            Return RootDataEditState.ActiveInstance.GetStateByIndex(index)
        End Function

        ''' <summary>
        ''' Сброс текущей транзакции и всех раскрытых объектов.
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub Reset()
            RootDataEditState.ActiveInstance.Reset()
        End Sub

#End Region

    End Class

End Namespace
