Imports System.Web

Namespace Util
    ''' <summary>
    ''' One T per ASP.NET session when a request with a session is running, else one per process.
    ''' </summary>
    Public Class InterningSessionWrapper(Of T As New)
        ''' <summary>
        ''' The key ends with the full name of T, so wrappers for different types can share one
        ''' Session without their entries clashing.
        ''' </summary>
        Private Shared ReadOnly s_Key As String = "InterningSessionWrapper:" & GetType(T).FullName
        Private Shared s_Process As T
        Private Shared ReadOnly s_Lock As New Object

        ''' <summary>
        ''' With a session, the lock on the session's SyncRoot stops two requests of one session
        ''' from both finding Nothing and creating two instances. With no HttpContext, or a context
        ''' without a session, one process-wide T is created on first use under s_Lock.
        ''' </summary>
        Public Shared ReadOnly Property Item() As T
            Get
                Dim ctx As HttpContext = HttpContext.Current
                If ctx IsNot Nothing AndAlso ctx.Session IsNot Nothing Then
                    SyncLock ctx.Session.SyncRoot
                        Dim o As Object = ctx.Session(s_Key)
                        If o Is Nothing Then
                            o = New T
                            ctx.Session(s_Key) = o
                        End If
                        Return CType(o, T)
                    End SyncLock
                End If
                SyncLock s_Lock
                    If s_Process Is Nothing Then s_Process = New T
                    Return s_Process
                End SyncLock
            End Get
        End Property
    End Class
End Namespace
