Imports TelvoNix.Poom

''' <summary>
''' L7: FolderWatcher's events from the device's notifications, delivered while this thread pumps
''' messages.
''' </summary>
Public Class WatcherTests

    ''' <summary>
    ''' Holds one line per raised event, as "ChangeType ItemType Oid", in the order the handlers
    ''' ran; Pumped empties it.
    ''' </summary>
    Private ReadOnly seen As New List(Of String)

    Private Sub Record(ByVal sender As Object, ByVal e As FolderEventArgs)
        seen.Add(e.ChangeType.ToString() & " " & e.ItemType.ToString() & " " & e.Oid)
    End Sub

    ''' <summary>
    ''' Runs twenty rounds of DoEvents and a 10 ms sleep so queued notifications reach the handlers
    ''' on this thread, then returns and clears what was recorded, so each assertion sees only
    ''' events since the previous call.
    ''' </summary>
    Private Function Pumped() As List(Of String)
        For n = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
        Dim result = seen.ToList()
        seen.Clear()
        Return result
    End Function

    <Fact>
    Public Sub SavedAndDeletedItemsRaiseEventsForTheFilteredFolders()
        ' The filter covers Calendar and Tasks only, which is why the contact saved below must
        ' raise nothing.
        Using app As New OutlookApplication(), watcher As New FolderWatcher(WatchedFolders.Calendar Or WatchedFolders.Tasks)
            AddHandler watcher.ItemCreated, AddressOf Record
            AddHandler watcher.ItemChanged, AddressOf Record
            AddHandler watcher.ItemDeleted, AddressOf Record
            Dim appt = CType(app.Calendar.Items.AddNew(), Appointment)
            appt.Subject = "Watched"
            appt.Save()
            Dim oid = appt.Oid
            Assert.Equal({"ItemCreated Appointment " & oid}, Pumped())
            appt.Location = "Here"
            appt.Save()
            Assert.Equal({"ItemChanged Appointment " & oid}, Pumped())
            appt.Delete()
            Assert.Equal({"ItemDeleted Appointment " & oid}, Pumped())

            Dim contact = CType(app.Contacts.Items.AddNew(), Contact)
            contact.LastName = "Unwatched"
            contact.Save()
            Assert.Empty(Pumped())

            ' After the filter switch, the contact's deletion is reported while the task saved
            ' next, now outside the filter, is not.
            watcher.Filter = WatchedFolders.Contacts
            ' The Oid is kept before Delete so the expected ItemDeleted line can be built.
            Dim contactOid = contact.Oid
            contact.Delete()
            Dim task = CType(app.Tasks.Items.AddNew(), Task)
            task.Subject = "No longer watched"
            task.Save()
            Assert.Equal({"ItemDeleted Contact " & contactOid}, Pumped())

            ' Once disabled, the watcher reports nothing for the task's deletion.
            watcher.Enabled = False
            task.Delete()
            Assert.Empty(Pumped())
        End Using
    End Sub

End Class
