' Declares an idle event and a factory that creates its manager.
Namespace Core
    Public Interface IIdleManager
        Event Idle As EventHandler
    End Interface

    Public Interface IIdleManagerFactory
        Function CreateIdleManager() As IIdleManager
    End Interface
End Namespace
