Namespace WindowsMobile.Data
    ''' <summary>
    '''   Arguments for notification event
    ''' </summary>
    Friend NotInheritable Class DBNotifyEventArgs : Inherits EventArgs
        ''' <summary>
        ''' Immutable: every field is set once in the constructor and exposed read-only.
        ''' </summary>
        Private theDBName As String
        Private theOid As Int32
        Private theParentOid As Int32
        ''' <summary>
        ''' Receives the notification's dwParam, which the watcher sets to the hash code of the
        ''' database name.
        ''' </summary>
        Private theParam As Int32

        Public Sub New(ByVal oid As Int32, ByVal parentOid As Int32, _
                        ByVal param As Int32, ByVal dbName As String)
            Me.theOid = oid
            Me.theParentOid = parentOid
            Me.theParam = param
            Me.theDBName = dbName
        End Sub

        ''' <summary>
        '''   ID of object that has been changed or created
        ''' </summary>
        Public ReadOnly Property Oid() As Int32
            Get
                Return Me.theOid
            End Get
        End Property

        ''' <summary>
        '''   ID of object that was folder at the time of change 
        '''     (<c>Int32.MinValue</c> if not available)
        ''' </summary>
        Public ReadOnly Property ParentOid() As Int32
            Get
                Return Me.theParentOid
            End Get
        End Property

        ''' <summary>
        ''' Equals the key under which the watched database is stored in the notificator.
        ''' </summary>
        Public ReadOnly Property Param() As Int32
            Get
                Return Me.theParam
            End Get
        End Property

        ''' <summary>
        ''' The name as passed to AddWatch, not read back from the device.
        ''' </summary>
        Public ReadOnly Property DBName() As String
            Get
                Return Me.theDBName
            End Get
        End Property

    End Class
End Namespace
