' Turns database change notifications into item events for the calendar, contacts and tasks
' stores. Each start creates a DBNotificator and has it watch the database name for every flag set
' in Filter. Its change, create and delete callbacks map the database name back to an ItemType and
' raise ItemChanged, ItemCreated or ItemDeleted through the overridable On* methods. Enabled and
' Filter drive Start, Stop and Restart, so changing the filter while enabled rebuilds the watch
' set.
Imports TelvoNix.WindowsMobile.Data
Imports TelvoNix.Poom.Internal

Namespace Poom

Public Class FolderWatcher
    Inherits System.ComponentModel.Component

#Region "Declarations"

    Private WithEvents myNotificator As DBNotificator

    Event ItemChanged As FolderEventHandler
    Event ItemDeleted As FolderEventHandler
    Event ItemCreated As FolderEventHandler

#End Region

#Region "Constants"
    Private Const AppointmentsDB As String = "Appointments Database"
    Private Const ContactsDB As String = "Contacts Database"
    Private Const TasksDB As String = "Tasks Database"

#End Region

#Region "Ctor"

    ''' <summary>
    ''' Unlike the filter overload, this leaves the watcher disabled with all folders selected; set
    ''' Enabled to True to begin receiving events.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        theFilter = WatchedFolders.All
    End Sub

    Public Sub New(ByVal filter As WatchedFolders)
        MyBase.new()
        theFilter = filter
        ' Restart's Stop finds no notificator yet and only clears the flag, then Start begins
        ' watching at once.
        Restart()
    End Sub
#End Region

#Region "Notificator Management"

    Private Sub Start()
        ' Enabled reads True from here on, including when one of the AddWatch calls below throws.
        thisEnabled = True

        ' A fresh notificator is made on each start; Stop disposes the previous one.
        myNotificator = New DBNotificator
        Try
            ' Filter is a flag set, and the bitwise And is nonzero, hence True, only when that bit
            ' is set; for example, Calendar Or Tasks watches two databases. A
            ' FileNotFoundException from AddWatch is rethrown as NotSupportedException naming the
            ' database, with the original as the inner exception, and the stores after it are then
            ' not watched.
            If Me.Filter And WatchedFolders.Calendar Then myNotificator.AddWatch(AppointmentsDB)
        Catch notSupported As IO.FileNotFoundException
            Throw New NotSupportedException(Core.GetExceptionString("Watcher_ItemTypeNotSupported", AppointmentsDB), notSupported)
        End Try
        Try
            If Me.Filter And WatchedFolders.Contacts Then myNotificator.AddWatch(ContactsDB)
        Catch notSupported As IO.FileNotFoundException
            Throw New NotSupportedException(Core.GetExceptionString("Watcher_ItemTypeNotSupported", ContactsDB), notSupported)
        End Try
        Try
            If Me.Filter And WatchedFolders.Tasks Then myNotificator.AddWatch(TasksDB)
        Catch notSupported As IO.FileNotFoundException
            Throw New NotSupportedException(Core.GetExceptionString("Watcher_ItemTypeNotSupported", TasksDB), notSupported)
        End Try
    End Sub

    Private Sub [Stop]()
        thisEnabled = False
        If Not Me.myNotificator Is Nothing Then myNotificator.Dispose()
    End Sub

    Private Sub Restart()
        Me.Stop()
        Me.Start()
    End Sub

    Public Property Filter() As WatchedFolders
        Get
            Return theFilter
        End Get
        Set(ByVal value As WatchedFolders)
            ' Stored first so that Restart's Start reads the new flags; while the watcher is
            ' disabled, the value only takes effect at the next Start.
            theFilter = value
            If Me.Enabled Then Me.Restart()
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return thisEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Ignoring a repeated value stops a second True from creating another notificator on
            ' top of the first.
            If value = Me.Enabled Then Return

            If value Then
                Start()
            Else
                [Stop]()
            End If
        End Set
    End Property
#End Region

#Region "Event Dispatching"
    ''' <summary>
    ''' Maps back from the names passed to AddWatch. A name outside the three constants reaches End
    ''' Function and yields ItemType's zero value.
    ''' </summary>
    Private Function GetItemTypeOfDB(ByVal dbName As String) As ItemType
        Select Case dbName
            Case AppointmentsDB
                Return ItemType.Appointment
            Case TasksDB
                Return ItemType.Task
            Case ContactsDB
                Return ItemType.Contact
        End Select
    End Function

    ''' <summary>
    ''' Being overridable lets subclasses inspect events before handlers see them; an override that
    ''' skips the base call suppresses the event.
    ''' </summary>
    Protected Overridable Sub OnItemChanged(ByVal e As FolderEventArgs)
        RaiseEvent ItemChanged(Me, e)
    End Sub

    Protected Overridable Sub OnItemCreated(ByVal e As FolderEventArgs)
        RaiseEvent ItemCreated(Me, e)
    End Sub

    Protected Overridable Sub OnItemDeleted(ByVal e As FolderEventArgs)
        RaiseEvent ItemDeleted(Me, e)
    End Sub

#End Region

    Private theFilter As WatchedFolders

    Private thisEnabled As Boolean = False

#Region "Notification Events Relays"
    Private Sub myNotificator_ChangeNotify(ByVal sender As Object, ByVal e As TelvoNix.WindowsMobile.Data.DBNotifyEventArgs) Handles myNotificator.ChangeNotify
        ' Notifications that still arrive while disabled are dropped here instead of being raised
        ' as events.
        If Not Me.Enabled Then Return

        Dim evt As New FolderEventArgs(FolderEventType.ItemChanged, GetItemTypeOfDB(e.DBName), e.Oid)
        Me.OnItemChanged(evt)
    End Sub

    Private Sub myNotificator_CreateNotify(ByVal sender As Object, ByVal e As TelvoNix.WindowsMobile.Data.DBNotifyEventArgs) Handles myNotificator.CreateNotify
        If Not Me.Enabled Then Return

        Dim evt As New FolderEventArgs(FolderEventType.ItemCreated, GetItemTypeOfDB(e.DBName), e.Oid)
        Me.OnItemCreated(evt)
    End Sub

    Private Sub myNotificator_DeleteNotify(ByVal sender As Object, ByVal e As TelvoNix.WindowsMobile.Data.DBNotifyEventArgs) Handles myNotificator.DeleteNotify
        If Not Me.Enabled Then Return

        Dim evt As New FolderEventArgs(FolderEventType.ItemDeleted, GetItemTypeOfDB(e.DBName), e.Oid)
        Me.OnItemDeleted(evt)
    End Sub
#End Region

#Region "Dispose"

    ''' <summary>
    ''' Disposing the component also disposes the current notificator; a pass with disposing False
    ''' leaves the notificator alone.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Me.myNotificator IsNot Nothing Then myNotificator.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region
End Class

End Namespace ' TelvoNix.Poom
