' Immutable event data that a FolderWatcher hands to its handlers. It records which kind of change
' happened, which item type's store it came from, and the object identifier of the affected
' record. All three are fixed at construction and have no setters.
Namespace Poom

    Public NotInheritable Class FolderEventArgs
        Inherits EventArgs

        Private theChangeType As FolderEventType
        Private theItemType As ItemType
        Private theOid As Integer

        Public Sub New(ByVal changeType As FolderEventType, ByVal itemType As ItemType, ByVal oid As Integer)
            theChangeType = changeType
            theItemType = itemType
            theOid = oid
        End Sub

        Public ReadOnly Property ChangeType() As FolderEventType
            Get
                Return theChangeType
            End Get
        End Property

        Public ReadOnly Property ItemType() As ItemType
            Get
                Return theItemType
            End Get
        End Property

        Public ReadOnly Property Oid() As Integer
            Get
                Return theOid
            End Get
        End Property
    End Class

End Namespace ' TelvoNix.Poom
