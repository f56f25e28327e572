Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta

Namespace Security
    Public Enum AccessType
        [Select]
        Update
        Delete
    End Enum

    ''' <summary>What the user may do with a business object's rows.</summary>
    Public Interface IAccessPermissions
        ReadOnly Property CanSelect() As Boolean
        ReadOnly Property CanUpdate() As Boolean
        Function CanUpdateRow(ByVal row As DataRow) As Boolean
        Function CanDeleteRow(ByVal row As DataRow) As Boolean
    End Interface

    ''' <summary>All rights, or (canUpdate False) select only.</summary>
    Public Class DefaultAccessPermissions
        Implements IAccessPermissions

        Private ReadOnly m_CanUpdate As Boolean

        Public Sub New()
            Me.New(True)
        End Sub

        Public Sub New(ByVal canUpdate As Boolean)
            m_CanUpdate = canUpdate
        End Sub

        Public ReadOnly Property CanSelect() As Boolean Implements IAccessPermissions.CanSelect
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CanUpdate() As Boolean Implements IAccessPermissions.CanUpdate
            Get
                Return m_CanUpdate
            End Get
        End Property

        Public Function CanUpdateRow(ByVal row As DataRow) As Boolean Implements IAccessPermissions.CanUpdateRow
            Return m_CanUpdate
        End Function

        Public Function CanDeleteRow(ByVal row As DataRow) As Boolean Implements IAccessPermissions.CanDeleteRow
            Return m_CanUpdate
        End Function
    End Class

    ''' <summary>The rights of the logged-in user on an object, from the permissions stored at log-in.</summary>
    Public Class PermissionLoader
        ''' <summary>Entry True: all rights; False: select only; none or not logged in: AccessDeniedException.</summary>
        Public Shared Function Load(ByVal objInfo As ObjectInfo) As IAccessPermissions
            Dim session As SessionData = SessionData.ActiveInstance
            If Not session.LoggedIn Then Throw New AccessDeniedException(objInfo.Name, AccessType.Select, True)
            Dim canUpdate As Boolean
            If session.Permissions IsNot Nothing Then
                If session.Permissions.TryGetValue(objInfo.Name, canUpdate) Then
                    Return New DefaultAccessPermissions(canUpdate)
                End If
            End If
            Throw New AccessDeniedException(objInfo.Name, AccessType.Select, True)
        End Function
    End Class

    ''' <summary>
    ''' The user may not do that. objectWide is True when the whole object is closed to the
    ''' user, False when only this operation (e.g. deleting a row) is refused.
    ''' </summary>
    <Serializable()> _
    Public Class AccessDeniedException
        Inherits Exception

        Public Sub New(ByVal objectName As String, ByVal access As AccessType, ByVal objectWide As Boolean)
            MyBase.New(String.Format("{0} access to {1} denied{2}", access, objectName, IIf(objectWide, "", " for this row")))
            m_ObjectName = objectName
            m_Access = access
            m_ObjectWide = objectWide
        End Sub

        Private ReadOnly m_ObjectName As String
        Private ReadOnly m_Access As AccessType
        Private ReadOnly m_ObjectWide As Boolean

        Public ReadOnly Property ObjectName() As String
            Get
                Return m_ObjectName
            End Get
        End Property

        Public ReadOnly Property Access() As AccessType
            Get
                Return m_Access
            End Get
        End Property

        Public ReadOnly Property ObjectWide() As Boolean
            Get
                Return m_ObjectWide
            End Get
        End Property
    End Class
End Namespace
