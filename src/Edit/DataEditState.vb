Imports System.Collections.Generic
Imports EnterpriseCommon.Core
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util


Namespace Edit


    ''' <summary>
    ''' Represents a member of a hierarchy of visual states.
    ''' 
    ''' In EnterpriseClient framework states serve as an abstraction
    ''' for system objects and non-overlapping views.
    ''' 
    ''' States ease seamless navigation between views. Every child state can access and even change the parent state DOM.
    ''' </summary>
    Friend MustInherit Class DataEditState
        Implements IDataEditState


        ''' <summary>
        ''' The parent is fixed at construction and never replaced.
        ''' </summary>
        Private m_Parent As IDataEditState
        ''' <summary>
        ''' -1 means no index has been assigned yet.
        ''' </summary>
        Private m_Index As Integer = -1
        ''' <summary>
        ''' Every change to this dictionary must reset m_ChildrenCache to Nothing, or Children keeps
        ''' returning a stale array.
        ''' </summary>
        Private m_Children As New Dictionary(Of DBDataKey, IDataEditState)
        Private m_ChildrenCache As IDataEditState() = Nothing

        ''' <summary>
        ''' An empty URL means none has been set yet; the Url setter logs the first assignment
        ''' differently from a change.
        ''' </summary>
        Private m_Url As String = ""

        ''' <summary>
        ''' Backing store for the default Item property; values of any type under string names.
        ''' </summary>
        Private m_Dict As New Hashtable

        Protected Sub New(ByVal parentState As IDataEditState)
            ' A state that is its own parent would make the tree walks in Save and ClearTransient
            ' circular.
            Diag.Assert(parentState IsNot Me, "state cannot be the parent of itself")
            m_Parent = parentState
        End Sub

        ''' <summary>
        ''' Called when user accepts changes in this state of window.
        ''' </summary>
        ''' <remarks>In the detail form saves record to the disk</remarks>
        Public Event Accepted As AcceptedHandler Implements IDataEditState.Accepted

        ''' <summary>
        ''' Called when the action is completed. I.e., if the information should
        ''' be transmitted to the parent.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event ReceiveResult As ReceiveResultHandler Implements IDataEditState.ReceiveResult

        ''' <summary>
        ''' Gets the DataRowView region assigned to this data editing state.
        ''' </summary>
        Public MustOverride ReadOnly Property RowView() As System.Data.DataRowView Implements IDataEditState.RowView

        ''' <summary>
        ''' Gets the DataView reference.
        ''' </summary>
        Public MustOverride ReadOnly Property DataView() As System.Data.DataView Implements IDataEditState.DataView

        ''' <summary>
        ''' Gets the object reference pointed to by <seealso cref="Key"/>.
        ''' </summary>
        Public MustOverride ReadOnly Property BusinessObject() As EnterpriseClient.Core.IBusinessObject Implements IDataEditState.BusinessObject

        ''' <summary>
        ''' Gets the key to database record referenced by this state.
        ''' </summary>
        Public MustOverride ReadOnly Property Key() As EnterpriseClient.Edit.DBDataKey Implements IDataEditState.Key

        ''' <summary>
        ''' Locks the current state for the specified user and table.
        ''' </summary>
        ''' <param name="userName">User to lock the record for</param>
        ''' <param name="TableName">Name of table</param>
        ''' <param name="bLock">Tells whether to lock or unlock the record.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function Lock(ByVal userName As String, ByVal TableName As String, ByVal bLock As Boolean) As Boolean Implements IDataEditState.Lock

        ''' <summary>
        ''' Called before the state is abandoned to complete any pending edit.
        ''' </summary>
        Public MustOverride Sub Flush() Implements IDataEditState.Flush

        ''' <summary>
        ''' Writes the changes to the disk.
        ''' </summary>
        ''' <remarks></remarks>
        Public MustOverride Sub PartialAccept() Implements IDataEditState.PartialAccept

        ''' <summary>
        ''' Writes the changes to the disk.
        ''' </summary>
        ''' <remarks></remarks>
        Public MustOverride Sub Accept() Implements IDataEditState.Accept

        ''' <summary>
        ''' Rejects the changes, undoing everything.
        ''' </summary>
        Public MustOverride Sub Reject() Implements IDataEditState.Reject

        ''' <summary>
        ''' Executes the specified action in the data base.
        ''' </summary>
        ''' <param name="name">Name of the action to execute.</param>
        ''' <param name="keys">Keys to the database records. If null then the action is applied to the current record.</param>
        ''' <param name="additionalParams">Optional additional parameters.</param>
        ''' <returns>Whether the action succeeded.</returns>
        Public MustOverride Function PerformAction(ByVal name As String, Optional ByVal keys() As FilterSet = Nothing, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing, Optional ByVal needFlush As Boolean = True) As IAction Implements IDataEditState.PerformAction

        ''' <summary>
        ''' Gets the parent state.
        ''' </summary>
        Public ReadOnly Property Parent() As IDataEditState Implements IDataEditState.Parent
            Get
                Return m_Parent
            End Get
        End Property

        ''' <summary>
        ''' Gets index of state
        ''' </summary>
        ''' <value>
        ''' Index is defined by parent, but the state knows it's
        ''' index inside the list of its siblings.
        ''' 
        ''' If -1, then the index is not defined yet.
        ''' </value>
        Public Property Index() As Integer Implements IDataEditState.Index
            Get
                Return m_Index
            End Get
            Set(ByVal value As Integer)
                m_Index = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the arbitrary property of the class
        ''' </summary>
        ''' <param name="name">The name of property to set</param>
        ''' <remarks></remarks>
        Default Public Property Item(ByVal name As String) As Object
            Get
                ' A name never set returns Nothing rather than throwing.
                Return m_Dict(name)
            End Get
            Set(ByVal value As Object)
                ' Setting an existing name replaces its value.
                m_Dict(name) = value
            End Set
        End Property

        ''' <summary>
        ''' Saves the state of this form.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Save() Implements IDataEditState.Save
            ' Children are saved before this state. The loop walks the Children array, not the
            ' dictionary, so a child that re-registers under a new key during save does not
            ' disturb the iteration.
            For Each child As IDataEditState In Children
                child.Save()
            Next
            SaveSelf()
        End Sub

        ''' <summary>
        ''' Gets the URL of this state.
        ''' </summary>
        ''' <value>URL that defines this state.</value>
        ''' <remarks>
        ''' It is the URL of the form. If the form goes back to the
        ''' parent, then the URL is entirely lost. If the form
        ''' goes to the child form, then the URL is lost before following
        ''' Go command.
        ''' </remarks>
        Public Property Url() As String Implements IDataEditState.Url
            Get
                Return m_Url
            End Get
            Set(ByVal value As String)
                ' Re-assigning the same URL is ignored and not logged.
                If value = m_Url Then
                    Return
                ElseIf StringHelper.Nihil(m_Url, False) Then
                    ' setting URL for the first time
                    If m_Parent Is Nothing Then
                        Diag.Dbg("setting url to <{0}> (root)", value)
                    Else
                        Diag.Dbg("setting url to <{0}> (key {1})", value, Key)
                    End If
                Else
                    If m_Parent Is Nothing Then
                        Diag.Dbg("CHANGING url to <{0}> (was <{1}>; root)", value, m_Url)
                    Else
                        Diag.Dbg("CHANGING url to <{0}> (was {1}, key {2})", value, m_Url, Key)
                    End If
                End If
                m_Url = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the read-only collection of child states.
        ''' </summary>
        Public ReadOnly Property Children() As EnterpriseClient.Edit.IDataEditState() Implements IDataEditState.Children
            Get
                ' The array is built on the first read after a change and the same instance is
                ' returned until the next change, so callers must not modify it. With no children,
                ' ReDim(-1) yields an empty array.
                If m_ChildrenCache Is Nothing Then
                    ReDim m_ChildrenCache(m_Children.Count - 1)
                    m_Children.Values.CopyTo(m_ChildrenCache, 0)
                End If
                Return m_ChildrenCache
            End Get
        End Property

        ''' <summary>
        ''' Gets the child state.
        ''' </summary>
        ''' <param name="childKey">The key to DB record referenced by child state.</param>
        ''' <returns></returns>
        Public Overridable Function GetChildState(ByVal childKey As DBDataKey) As IDataEditState Implements IDataEditState.GetChildState
            ' Asking for a non-transient child first rejects all transient children. Asking for a
            ' transient child keeps them.
            Diag.Trace(childKey)
            Diag.Assert(childKey IsNot Nothing, "null child key")
            If Not childKey.Transient Then
                ClearTransient()
            End If
            ' An existing child with an equal key is reused; otherwise a new one is created,
            ' registered and then given its index.
            If m_Children.ContainsKey(childKey) Then
                Return m_Children(childKey)
            Else
                Dim newChild As IDataEditState = CreateChildState(childKey)
                RegisterChild(newChild)
                AssignIndex(newChild)
                Return newChild
            End If
        End Function

        ''' <summary>
        ''' Saves the child state and it's descendants.
        ''' </summary>
        ''' <param name="child"></param>
        Protected Sub RegisterChild(ByVal child As IDataEditState) Implements IDataEditState.RegisterChild
            Diag.Assert(Not child Is Nothing, "null child")
            Diag.Assert(Not child.Key Is Nothing, "null child key")
            ' Dictionary.Add throws on a duplicate key, so a state cannot be registered twice, and
            ' two children cannot share equal keys.
            m_Children.Add(child.Key, child)
            m_ChildrenCache = Nothing
        End Sub

        ''' <summary>
        ''' Removes the child state from the children collection.
        ''' </summary>
        ''' <param name="child">State to remove</param>
        ''' <remarks>It is better to use child's Reject method</remarks>
        Protected Sub RemoveChild(ByVal child As IDataEditState) Implements IDataEditState.RemoveChild
            Diag.Assert(Not child Is Nothing, "null child")
            Diag.Assert(Not child.Key Is Nothing, "null child key")
            ' Removing a key that is not present does nothing.
            m_Children.Remove(child.Key)
            m_ChildrenCache = Nothing
        End Sub

        Protected Sub SetIndex(ByVal newIndex As Integer)
            ' An index can be set only once and must be zero or greater.
            Diag.Assert(m_Index < 0, "cannot change index of DataEditState")
            Diag.Assert(newIndex >= 0, "invalid index: {0}", newIndex)
            m_Index = newIndex
        End Sub

        ''' <summary>
        ''' Assigns the small integer to the parent's child list
        ''' and thus allows an easy access to the children state
        ''' </summary>
        ''' <param name="state">Child state</param>
        ''' <remarks></remarks>
        Public MustOverride Sub AssignIndex(ByVal state As IDataEditState)

        ''' <summary>
        ''' Handles a value actually
        ''' </summary>
        ''' <param name="value">Value changed</param>
        ''' <remarks>By default handles the change of value
        ''' and resends it to the underlying parent.
        ''' </remarks>
        Public Overridable Sub ChildResult(ByVal value As Object) Implements IDataEditState.ChildResult
            Diag.Trace(value)
            ' By default a child's result is passed on unchanged as this state's own ReceiveResult
            ' event.
            OnReceiveResult(value)
        End Sub

        ''' <summary>
        ''' Called when the accept completed successfully.
        ''' It is used to fire the Accepted event.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnAccept()
            RaiseEvent Accepted(Me)
        End Sub

        ''' <summary>
        ''' Called when the action is completed or the state is unfolded
        ''' to send it's result to the parent.
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnReceiveResult(ByVal value As Object)
            RaiseEvent ReceiveResult(Me, value)
        End Sub

        ''' <summary>
        ''' Saves the specific state data.
        ''' </summary>
        ''' <remarks></remarks>
        Protected MustOverride Sub SaveSelf()

        ''' <summary>
        ''' Creates the child state from the given key.
        ''' </summary>
        ''' <param name="childKey"></param>
        ''' <returns></returns>
        Protected MustOverride Function CreateChildState(ByVal childKey As DBDataKey) As IDataEditState

        ''' <summary>
        ''' Clears the children dictionary.
        ''' </summary>
        ''' <remarks>
        ''' Better don't use.
        ''' </remarks>
        Protected Sub ClearChildren()
            ' Children are dropped without calling their Reject.
            m_Children.Clear()
            m_ChildrenCache = Nothing
        End Sub

        Private Sub ClearTransient()
            ' States are collected first so that Reject can remove a child from m_Children without
            ' changing the collection being enumerated. This method does not itself remove
            ' anything; removal is left to each state's Reject.
            Dim toRemove As New List(Of Edit.IDataEditState)
            For Each state As Edit.IDataEditState In m_Children.Values
                If state.Key.Transient Then
                    toRemove.Add(state)
                End If
            Next
            For Each state As Edit.IDataEditState In toRemove
                state.Reject()
            Next
        End Sub
    End Class

End Namespace
