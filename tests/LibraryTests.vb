Imports TelvoNix.Poom

''' <summary>
''' L1, L2, L4, L5, L6 and L9 through TelvoNix's public API, on the device stand-in.
''' </summary>
Public Class LibraryTests

    ''' <summary>
    ''' The cast fails if AddNew picked a different wrapper for the folder's DefaultItemType, so
    ''' each use also checks that dispatch.
    ''' </summary>
    Private Shared Function Added(Of T As OutlookItem)(ByVal folder As Folder) As T
        Return CType(folder.Items.AddNew(), T)
    End Function

    <Fact>
    Public Sub SessionReachesItsFoldersAndCities()
        ' This test logs off itself instead of using Using, so it can check what happens after
        ' Logoff.
        Dim app As New OutlookApplication()
        Assert.NotEmpty(app.Version)
        Assert.True(app.OutlookCompatible)
        Assert.True(app.HasCities)
        ' Each standard folder must report its own item type, since AddNew picks the wrapper from
        ' it.
        Assert.Equal({ItemType.Appointment, ItemType.Contact, ItemType.Task, ItemType.City},
                     {app.Calendar.DefaultItemType, app.Contacts.DefaultItemType, app.Tasks.DefaultItemType, app.Cities.DefaultItemType})
        Dim city = Added(Of City)(app.Cities)
        city.Name = "Christchurch"
        city.Country = "New Zealand"
        city.Save()
        ' The same saved city can serve as both the home city and the visiting city.
        app.HomeCity = city
        app.VisitingCity = city
        app.CurrentCityIndex = CurrentCity.VisitingCity
        Assert.Equal(CurrentCity.VisitingCity, app.CurrentCityIndex)
        ' Nothing is refused with ArgumentNullException rather than clearing the home city.
        Assert.Throws(Of ArgumentNullException)(Sub() app.HomeCity = Nothing)
        app.Logoff()
        ' After Logoff the session counts as disposed, so even reading a folder throws.
        Assert.Throws(Of ObjectDisposedException)(Function() app.Calendar)
    End Sub

    <Fact>
    Public Sub AppointmentIsSavedReadCopiedAndDeleted()
        Using app As New OutlookApplication()
            Dim appt = Added(Of Appointment)(app.Calendar)
            ' Oid 0 marks an item that has never been saved; the check after Save shows it then
            ' gets a nonzero Oid.
            Assert.Equal(0, appt.Oid)
            appt.Subject = "AO-07 pass"
            appt.Location = "Christchurch"
            appt.Body = "Maximum elevation 52 degrees"
            appt.Start = New Date(2026, 12, 15, 21, 30, 0)
            appt.Duration = TimeSpan.FromMinutes(21)
            appt.ReminderSet = True
            appt.BodyInk = {1, 2, 3}
            appt.Save()
            ' Display is only accepted for a saved item with no later changes, so it follows Save.
            appt.Display()
            Assert.NotEqual(0, appt.Oid)
            ' End is derived from Start plus Duration: 21:30 plus 21 minutes reads back as 21:51.
            Assert.Equal(New Date(2026, 12, 15, 21, 51, 0), appt.End)
            ' Setting End changes Duration rather than Start: 22:00 minus 21:30 gives 30 minutes.
            appt.End = New Date(2026, 12, 15, 22, 0, 0)
            Assert.Equal(TimeSpan.FromMinutes(30), appt.Duration)
            Assert.Equal({"AO-07 pass", "Christchurch", "Maximum elevation 52 degrees"}, {appt.Subject, appt.Location, appt.Body})
            Assert.Equal(New Byte() {1, 2, 3}, appt.BodyInk)
            Assert.True(appt.ReminderSet)

            ' A copy starts as a new item with the same fields and Oid 0; saving it gives it an
            ' Oid of its own.
            Dim copy = CType(appt.Copy(), Appointment)
            Assert.Equal(0, copy.Oid)
            Assert.Equal("AO-07 pass", copy.Subject)
            copy.Save()
            Assert.NotEqual(appt.Oid, copy.Oid)
            appt.Save()
            appt.Delete()
            copy.Delete()
            ' Delete resets the Oid to 0, the same value a never-saved item has.
            Assert.Equal(0, appt.Oid)
        End Using
    End Sub

    <Fact>
    Public Sub ContactIsSavedReadCopiedAndDeleted()
        Using app As New OutlookApplication()
            Dim contact = Added(Of Contact)(app.Contacts)
            contact.FirstName = "Kiri"
            contact.LastName = "Te Kanawa"
            contact.Email1Address = "kiri@example.org"
            contact.Birthday = New Date(1944, 3, 6)
            contact.Save()
            contact.Display()
            Assert.Equal({"Kiri", "Te Kanawa", "kiri@example.org"}, {contact.FirstName, contact.LastName, contact.Email1Address})
            Assert.Equal(New Date(1944, 3, 6), contact.Birthday)
            ' A date that was never set reads back as Date.MinValue, not Nothing.
            Assert.Equal(Date.MinValue, contact.Anniversary)
            ' The copy is never saved, so it has nothing to delete.
            Dim copy = CType(contact.Copy(), Contact)
            Assert.Equal("Te Kanawa", copy.LastName)
            contact.Delete()
            Assert.Equal(0, contact.Oid)
        End Using
    End Sub

    <Fact>
    Public Sub TaskIsSavedReadCopiedAndDeleted()
        Using app As New OutlookApplication()
            Dim task = Added(Of Task)(app.Tasks)
            ' A non-ASCII subject checks that accented text reads back unchanged.
            task.Subject = "Café"
            task.StartDate = New Date(2026, 12, 20, 8, 0, 0)
            task.DueDate = New Date(2026, 12, 21, 8, 0, 0)
            task.ReminderTime = New Date(2026, 12, 19, 8, 0, 0)
            task.Importance = Importance.High
            task.Save()
            task.Display()
            Assert.Equal("Café", task.Subject)
            Assert.Equal(Importance.High, task.Importance)
            Assert.Equal(Nothing, task.DateCompleted)
            task.Complete = True
            ' Setting Complete stamps DateCompleted with today's date and no time of day.
            Assert.Equal(Date.Today, task.DateCompleted)
            Dim copy = CType(task.Copy(), Task)
            Assert.Equal(New Date(2026, 12, 21, 8, 0, 0), copy.DueDate)
            task.Delete()
        End Using
    End Sub

    <Fact>
    Public Sub CityIsSavedReadCopiedAndDeleted()
        Using app As New OutlookApplication()
            Dim city = Added(Of City)(app.Cities)
            city.Name = "Taupō"
            city.Country = "New Zealand"
            ' Latitude and Longitude are integers here; -3869 is accepted, while 9001 is refused
            ' further down.
            city.Latitude = -3869
            city.Longitude = 17608
            city.AirportCode = "TUO"
            city.Save()
            Assert.Equal({"Taupō", "New Zealand", "TUO"}, {city.Name, city.Country, city.AirportCode})
            Assert.Equal({-3869, 17608}, {city.Latitude, city.Longitude})
            ' A city added through AddNew reports InRom as False.
            Assert.False(city.InRom)
            Dim copy = CType(city.Copy(), City)
            ' ToString of a city gives its name.
            Assert.Equal("Taupō", copy.ToString())
            city.Delete()
            ' The range check is in the setter, so it still throws for 9001 after the city is
            ' deleted.
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() city.Latitude = 9001)
        End Using
    End Sub

    ''' <summary>ArgumentOutOfRangeException takes the library's text as its parameter name.</summary>
    Private Shared Sub Refused(Of T As Exception)(ByVal message As String, ByVal action As Action)
        ' Contains, not Equal, lets one helper match texts that an exception type wraps with extra
        ' words.
        Assert.Contains(message, Assert.Throws(Of T)(action).Message)
    End Sub

    <Fact>
    Public Sub SaveRulesRefuseWithTheirMessages()
        Using app As New OutlookApplication()
            Dim appt = Added(Of Appointment)(app.Calendar)
            appt.Start = New Date(2026, 12, 15, 10, 0, 0)
            appt.End = New Date(2026, 12, 15, 9, 0, 0)
            ' Save compares End with Start; the bracketed names are the two properties compared.
            Refused(Of InvalidOperationException)("Appointment: the end is before the start (Start, End).", Sub() appt.Save())
            appt.End = New Date(2027, 1, 20)
            ' A span of more than a month fails the 31-day limit on Save, while the Duration
            ' setter refuses exactly 31 days at once, so the limit is exclusive.
            Refused(Of InvalidOperationException)("The duration of the Appointment must be less than 31 days.", Sub() appt.Save())
            Refused(Of ArgumentOutOfRangeException)("The duration of the Appointment must be less than 31 days.", Sub() appt.Duration = TimeSpan.FromDays(31))
            ' A subject of exactly 4096 characters is already refused, so at most 4095 are
            ' accepted.
            Refused(Of ArgumentOutOfRangeException)("Subject cannot be longer than 4096 characters.", Sub() appt.Subject = New String("x"c, 4096))

            ' A new contact with none of the listed name fields set cannot be saved.
            Refused(Of InvalidOperationException)("A contact needs a last name, first name, company name or FileAs to be saved.", Sub() Added(Of Contact)(app.Contacts).Save())

            Dim city = Added(Of City)(app.Cities)
            ' Name is checked before Country, so a city with neither reports the missing name
            ' first.
            Refused(Of InvalidOperationException)("A city cannot be saved without a name.", Sub() city.Save())
            city.Name = "Oamaru"
            Refused(Of InvalidOperationException)("A city cannot be saved without a country.", Sub() city.Save())
        End Using
    End Sub

    <Fact>
    Public Sub TaskReminderRules()
        Using app As New OutlookApplication()
            Dim task = Added(Of Task)(app.Tasks)
            task.Subject = "Reminder rules"
            task.ReminderTime = New Date(2026, 12, 1, 8, 0, 0)
            ' A reminder needs a start or due date to be measured against.
            Refused(Of InvalidOperationException)("A task with no start or due date cannot have a reminder time.", Sub() task.Save())
            task.DueDate = New Date(2026, 12, 10, 7, 0, 0)
            task.ReminderTime = New Date(2026, 12, 10, 9, 0, 0)
            ' A 9:00 reminder is after a 7:00 due time on the same day; the Save below shows that
            ' 8:00 AM on the due date is the one time allowed past it.
            Refused(Of InvalidOperationException)("A reminder after the due date can only be at 8:00 AM on the due date.", Sub() task.Save())
            task.ReminderTime = New Date(2026, 12, 10, 8, 0, 0)
            task.Save()
            ' A start one day after the due date fails the order check, which names DueDate first.
            task.StartDate = New Date(2026, 12, 11)
            Refused(Of InvalidOperationException)("Task: the end is before the start (DueDate, StartDate).", Sub() task.Save())
            task.StartDate = New Date(2026, 12, 9)
            ' The start now falls one day before the due date, so the 8:00 reminder on the due
            ' date lies after the start.
            Refused(Of InvalidOperationException)("The reminder cannot be after the start date.", Sub() task.Save())
            task.ReminderTime = New Date(2026, 10, 1)
            ' About ten weeks before the start is outside the 45-day window.
            Refused(Of InvalidOperationException)("The reminder cannot be more than 45 days before the StartDate.", Sub() task.Save())
            ' With no due date, a reminder one day before the start passes every rule above.
            task.DueDate = Nothing
            task.ReminderTime = New Date(2026, 12, 8)
            task.Save()
        End Using
    End Sub

    <Fact>
    Public Sub UnsavedOrChangedItemsCannotBeDisplayedOrDeleted()
        Using app As New OutlookApplication()
            Dim contact = Added(Of Contact)(app.Contacts)
            ' A company name alone is enough to make a contact saveable under the rule shown
            ' earlier.
            contact.CompanyName = "AMSAT-ZL"
            Refused(Of InvalidOperationException)("An item that has never been saved (Oid 0) cannot be deleted.", Sub() contact.Delete())
            Dim shown = Assert.Throws(Of InvalidOperationException)(Sub() contact.Display())
            Assert.Equal("Cannot display an item that is new or has changed since it was saved.", shown.Message)
            ' The native failure is kept as the inner exception, under a general outer message.
            Assert.Equal("The native call was given invalid arguments.", shown.InnerException.Message)
            contact.Save()
            contact.Display()
            ' Any change after Save makes Display fail again until the item is saved once more.
            contact.Department = "Beacons"
            Assert.Throws(Of InvalidOperationException)(Sub() contact.Display())
            contact.Delete()
        End Using
    End Sub

    <Fact>
    Public Sub RecipientsAreAddedCountedEnumeratedAndRemoved()
        Using app As New OutlookApplication()
            Dim appt = Added(Of Appointment)(app.Calendar)
            appt.Subject = "Pass party"
            ' An appointment with no recipients is a non-meeting; adding the first recipient turns
            ' it into a meeting.
            Assert.Equal(MeetingStatus.NonMeeting, appt.MeetingStatus)
            Dim recipients = appt.Recipients
            Assert.Equal("ZL3AB", recipients.Add("ZL3AB").Name)
            recipients.Add("ZL4CD")
            recipients.Add("ZL1EF")
            Assert.Equal(3, recipients.Count)
            Assert.Equal(MeetingStatus.Meeting, appt.MeetingStatus)
            ' Recipients are enumerated in the order they were added.
            Assert.Equal({"ZL3AB", "ZL4CD", "ZL1EF"}, recipients.Cast(Of Recipient).Select(Function(r) r.Name))
            ' RemoveAt shifts later entries down: removing index 1 leaves the first and third
            ' names.
            recipients.RemoveAt(1)
            Assert.Equal({"ZL3AB", "ZL1EF"}, appt.Recipients.Cast(Of Recipient).Select(Function(r) r.Name))
            ' After the removal only indexes 0 and 1 exist, so index 2 is out of range.
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() recipients(2))
            ' Send and Cancel are called on the unsaved meeting; the test only checks that neither
            ' throws.
            appt.Send()
            appt.Cancel()
        End Using
    End Sub

End Class
