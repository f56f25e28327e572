Imports EnterpriseCommon.Diagnostics

Namespace Core
''' <summary>
''' Runs the base processing, then passes Filling and Filled to each child extender. Each child is
''' checked against its own list or detail flag. A Nothing child array means no child applies.
''' </summary>
Friend Class CompositeObjectExtender
    Inherits DefaultObjectExtender

#Region " DefaultObjectExtender overrides "

    ''' <summary>
    ''' False when there are no children. BusinessObject then never calls Filling or Filled, so the
    ''' base processing is skipped as well.
    ''' </summary>
    Public Overrides ReadOnly Property AppliesToList() As Boolean
        Get
            If m_ObjectExtenders Is Nothing Then Return False
            For Each iox As IObjectExtender In m_ObjectExtenders
                If iox.AppliesToList Then Return True
            Next
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property AppliesToDetail() As Boolean
        Get
            If m_ObjectExtenders Is Nothing Then Return False
            For Each iox As IObjectExtender In m_ObjectExtenders
                If iox.AppliesToDetail Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>determine if we should be using the extender</summary>
    ''' <remarks>set up so we only need to call this to determine which bit of the extender code we should use</remarks>
    Private Function ShouldUseExtender(ByVal extender As IObjectExtender, ByVal tableType As EnterpriseCommon.Core.DBTableType) As Boolean
        If tableType = EnterpriseCommon.Core.DBTableType.MasterTable Then
            Return extender.AppliesToList
        End If
        Return extender.AppliesToDetail
    End Function

    ''' <summary>Assert any pre-conditions needed for this object</summary>
    ''' <param name="businessObject">object to process</param>
    ''' <remarks>Do any pre-processing of the object before it is displayed in the FormObject</remarks>
    Public Overrides Sub Filling(ByVal businessObject As IBusinessObject)
        Diag.Trace(businessObject.TableType)

        ' perform default processing before user extender
        MyBase.Filling(businessObject)

        If m_ObjectExtenders Is Nothing Then Exit Sub
        For Each iox As IObjectExtender In m_ObjectExtenders
            ' Each child is tested on its own. A child that applies only to details is skipped for
            ' a master table, even if a sibling applies.
            If ShouldUseExtender(iox, businessObject.TableType) Then
                iox.Filling(businessObject)
            End If
        Next
    End Sub

    ''' <summary>Assert any post-conditions needed for this object</summary>
    ''' <param name="businessObject">object to process</param>
    ''' <remarks>Do any post-processing of the object after it is read from the DB and loaded into the DataSet on the client</remarks>
    Public Overrides Sub Filled(ByVal businessObject As IBusinessObject)
        Diag.Trace(businessObject.TableType)

        ' perform default processing before user extender
        MyBase.Filled(businessObject)

        If m_ObjectExtenders Is Nothing Then Exit Sub
        For Each iox As IObjectExtender In m_ObjectExtenders
            If ShouldUseExtender(iox, businessObject.TableType) Then
                iox.Filled(businessObject)
            End If
        Next
    End Sub

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property ObjectExtenders() As IObjectExtender()
        Get
            Return m_ObjectExtenders
        End Get
        Set(ByVal value As IObjectExtender())
            m_ObjectExtenders = value
        End Set
    End Property

    Private m_ObjectExtenders() As IObjectExtender = Nothing

End Class
End Namespace
