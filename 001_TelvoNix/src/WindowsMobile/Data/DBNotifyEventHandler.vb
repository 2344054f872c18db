' Delegate shape for database notification handlers: sender plus DBNotifyEventArgs.
Namespace WindowsMobile.Data
    Friend Delegate Sub DBNotifyEventHandler(ByVal sender As Object, ByVal e As DBNotifyEventArgs)
End Namespace
