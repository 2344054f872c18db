' Signature for folder item notifications: sender plus FolderEventArgs details.
Namespace Poom
    Public Delegate Sub FolderEventHandler(ByVal sender As Object, ByVal e As FolderEventArgs)
End Namespace
