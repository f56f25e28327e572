' Acts as the top of a tree of edit states. It has no row, business object or data set of its own,
' so its data members and operations throw. Instead it serves as the registry that gives integer
' indexes to states and finds them again by index. One root is kept per web session in the ASP.NET
' runtime cache under a key built from the session ID, and one shared root is used when there is
' no HTTP context. AssignIndex records a state under the next free number, UnregisterState removes
' it, and Reset drops the children and starts numbering again.
Imports EnterpriseCommon
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Core
Imports EnterpriseCLR
Imports System.Web.Caching

Namespace Edit

    Friend Class RootDataEditState
        Inherits DataEditState

        ''' <summary>
        ''' Shared root used only when there is no HttpContext; GetStaticActiveInstance creates it
        ''' once and returns it afterwards.
        ''' </summary>
        Private Shared s_ActiveInstance As RootDataEditState = Nothing

        ''' <summary>
        ''' Sliding expiration of the per-session cache entry: a root that is not read for three
        ''' hours leaves the cache, and the next access builds a fresh, empty one.
        ''' </summary>
        Private Const MaxSessionHours As Double = 3

        ''' <summary>
        ''' Index of each registered state mapped to the state; index 0 is kept for the root itself
        ''' by the constructor and by Reset.
        ''' </summary>
        Private m_IndexMap As IDictionary(Of Integer, IDataEditState)
        ''' <summary>
        ''' Next number to hand out; it starts at 1 because 0 is the root and only grows, so numbers
        ''' of unregistered states are not reused until Reset.
        ''' </summary>
        Private m_NextIndex As Integer

        Private Sub New()
            MyBase.New(Nothing)

            ' The URL is read from the StartPage setting, with "~/Default.aspx" passed as its
            ' default.
            Url = EnterpriseCommon.Configuration.Config.GetSetting("StartPage", "~/Default.aspx")

            SetIndex(0)
            m_IndexMap = New Generic.Dictionary(Of Integer, IDataEditState)
            m_IndexMap(0) = Me
            m_NextIndex = 1
        End Sub

        ''' <summary>
        ''' The root carries no data, so this and the following data members throw
        ''' InternalErrorException instead of returning a value.
        ''' </summary>
        Public Overrides ReadOnly Property RowView() As System.Data.DataRowView
            Get
                Throw New InternalErrorException("unable to get RowView for the Root state")
            End Get
        End Property

        Public Overrides ReadOnly Property DataView() As System.Data.DataView
            Get
                Throw New InternalErrorException("unable to get DataView for the Root state")
            End Get
        End Property

        Public Overrides ReadOnly Property BusinessObject() As EnterpriseClient.Core.IBusinessObject
            Get
                Throw New InternalErrorException("unable to get BusinessObject for the Root state")
            End Get
        End Property

        Public Overrides ReadOnly Property Key() As DBDataKey
            Get
                Throw New InternalErrorException("unable to get BusinessObject for the Root state")
            End Get
        End Property

        Public Overrides Function Lock(ByVal userName As String, ByVal TableName As String, ByVal bLock As Boolean) As Boolean
            Throw New InternalErrorException("unable to lock the Root state")
        End Function

        Public Overrides Sub Flush()
            Throw New InternalErrorException("unable to Flush the Root state")
        End Sub

        Public Overrides Sub PartialAccept()
            Throw New InternalErrorException("unable to PartialAccept the Root state")
        End Sub

        Public Overloads Overrides Sub Accept()
            Throw New InternalErrorException("unable to Accept the Root state")
        End Sub

        Public Overrides Sub Reject()
            Throw New InternalErrorException("unable to Reject the Root state")
        End Sub

        Public Overrides Function PerformAction(ByVal name As String, Optional ByVal keys() As FilterSet = Nothing, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing, Optional ByVal needFlush As Boolean = True) As IAction
            Throw New InternalErrorException("unable to PerformAction on the Root state")
        End Function

        Protected Overrides Sub SaveSelf()
            'super root has no separate business object and data set
            'therefore we have no persistent date at its level
        End Sub

        ''' <summary>
        ''' List tables get a ListDataEditState; every other table type gets a DetailDataEditState.
        ''' </summary>
        Protected Overrides Function CreateChildState(ByVal childKey As DBDataKey) As IDataEditState
            If childKey.TableType = DBTableType.List Then
                Return New ListDataEditState(Me, childKey)
            End If

            Return New DetailDataEditState(Me, childKey)
        End Function

        ''' <summary>
        ''' The check and the creation run under one lock on the type object, so concurrent first
        ''' callers all get the same instance.
        ''' </summary>
        Private Shared Function GetStaticActiveInstance() As RootDataEditState
            SyncLock GetType(RootDataEditState)
                If s_ActiveInstance Is Nothing Then
                    s_ActiveInstance = New RootDataEditState
                End If
            End SyncLock

            Return s_ActiveInstance
        End Function

        Public Shared ReadOnly Property ActiveInstance() As RootDataEditState
            Get
                If System.Web.HttpContext.Current Is Nothing Then
                    ' The shared instance is created lazily, under a lock.
                    Return GetStaticActiveInstance()
                End If

                ' Each session gets its own root and index map, keyed by "RootDataEditState-" plus
                ' the session ID.
                Dim cacheKey As String = "RootDataEditState-" & System.Web.HttpContext.Current.Session.SessionID
                Dim instance As RootDataEditState = CType(System.Web.HttpRuntime.Cache(cacheKey), RootDataEditState)

                If instance Is Nothing Then
                    instance = New RootDataEditState
                    ' NotRemovable priority keeps memory pressure from evicting the root; with no
                    ' absolute expiration, only the sliding three-hour window ends it.
                    System.Web.HttpRuntime.Cache.Insert( _
                        cacheKey, instance, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, _
                        TimeSpan.FromHours(MaxSessionHours), System.Web.Caching.CacheItemPriority.NotRemovable, Nothing)
                End If

                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Numbers states in call order: after construction or Reset the first state gets 1 and the
        ''' next gets 2.
        ''' </summary>
        Public Overrides Sub AssignIndex(ByVal state As IDataEditState)
            state.Index = m_NextIndex
            m_IndexMap(m_NextIndex) = state
            m_NextIndex += 1
        End Sub

        ''' <summary>
        ''' Removal uses the state's current Index; the root is refused so that index 0 always
        ''' resolves.
        ''' </summary>
        Public Sub UnregisterState(ByVal state As IDataEditState)
            Diag.Assert(Not TypeOf state Is RootDataEditState, "cannot remove root state")
            m_IndexMap.Remove(state.Index)
        End Sub

        ''' <summary>
        ''' Unknown or unregistered indexes yield Nothing rather than an exception.
        ''' </summary>
        Public Function GetStateByIndex(ByVal index As Integer) As IDataEditState
            If (m_IndexMap.ContainsKey(index)) Then
                Return m_IndexMap(index)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' After clearing, only the root remains at 0 and numbering restarts at 1, so indexes
        ''' handed out before Reset no longer resolve.
        ''' </summary>
        Public Sub Reset()
            ClearChildren()

            m_IndexMap.Clear()
            m_IndexMap(0) = Me
            m_NextIndex = 1
        End Sub

    End Class

End Namespace
