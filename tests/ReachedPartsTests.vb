Imports TelvoNix.Poom

''' <summary>
''' L3, L6 and L8: recurrence exceptions, time zones and infrared, each reached from a new
''' OutlookApplication.
''' </summary>
Public Class ReachedPartsTests

    <Fact>
    Public Sub MovedAndDeletedOccurrencesAreExceptions()
        Using app As New OutlookApplication()
            ' The calendar folder's AddNew yields an Appointment wrapper, so the direct cast
            ' holds.
            Dim appt = CType(app.Calendar.Items.AddNew(), Appointment)
            appt.Subject = "AO-07 net"
            appt.Start = New Date(2026, 12, 1, 20, 0, 0)
            appt.Duration = TimeSpan.FromMinutes(30)
            ' The pattern is fetched and changed before Save; IsRecurring afterwards shows that
            ' Save kept those changes.
            Dim pattern = appt.GetRecurrencePattern()
            pattern.RecurrenceType = RecurrenceType.Weekly
            pattern.DayOfWeekMask = DaysOfWeek.Tuesday
            pattern.Occurrences = 10
            appt.Save()
            Assert.True(appt.IsRecurring)
            ' Ten weekly occurrences span nine weeks: the first start plus 63 days gives the
            ' PatternEndDate, at midnight.
            Assert.Equal(New Date(2027, 2, 2), pattern.PatternEndDate)

            ' An occurrence is looked up by its original start, date and time together.
            Dim moved = pattern.GetOccurrence(New Date(2026, 12, 8, 20, 0, 0))
            ' Moving an occurrence to the next day and saving it records an exception that keeps
            ' the original date.
            moved.Start = New Date(2026, 12, 9, 20, 0, 0)
            moved.Save()
            ' Deleting an occurrence records an exception marked as deleted, with no appointment
            ' of its own.
            pattern.GetOccurrence(New Date(2026, 12, 15, 20, 0, 0)).Delete()

            Dim exceptions = pattern.Exceptions.Cast(Of RecurrenceException).ToList()
            ' Exceptions come back in order of original date and carry the original start, not the
            ' moved one.
            Assert.Equal({New Date(2026, 12, 8, 20, 0, 0), New Date(2026, 12, 15, 20, 0, 0)}, exceptions.Select(Function(x) x.OriginalDate))
            Assert.Equal({False, True}, exceptions.Select(Function(x) x.Deleted))
            ' The moved exception hands back the series' own wrapper instance, not a new one.
            Assert.Same(appt, exceptions(0).AppointmentItem)
            Assert.Null(exceptions(1).AppointmentItem)

            ' A Thursday, and a Tuesday after the tenth occurrence, are no occurrences.
            Assert.Throws(Of ArgumentException)(Function() pattern.GetOccurrence(New Date(2026, 12, 10, 20, 0, 0)))
            Assert.Throws(Of ArgumentException)(Function() pattern.GetOccurrence(New Date(2027, 2, 9, 20, 0, 0)))
            Dim task = CType(app.Tasks.Items.AddNew(), Task)
            ' A task also has a recurrence pattern, but reading its Exceptions is not supported.
            Assert.Throws(Of NotSupportedException)(Function() task.GetRecurrencePattern().Exceptions)
        End Using
    End Sub

    <Fact>
    Public Sub TimeZonesGiveOffsetAndDaylightChanges()
        Using app As New OutlookApplication()
            Dim city = CType(app.Cities.Items.AddNew(), City)
            ' The city stores only an index; the session turns it into a zone object.
            city.TimeZoneIndex = 1
            Dim nz = app.GetTimeZoneFromIndex(city.TimeZoneIndex)
            Assert.Equal({"New Zealand Standard Time", "New Zealand Daylight Time"}, {nz.StandardName, nz.DaylightName})
            ' The offset is 12 hours in mid-year and 13 in December, when daylight time is on in
            ' this southern zone.
            Assert.Equal(TimeSpan.FromHours(12), nz.GetUtcOffset(New Date(2026, 7, 1)))
            Assert.Equal(TimeSpan.FromHours(13), nz.GetUtcOffset(New Date(2026, 12, 15)))
            ' Daylight time begins on the last Sunday of September, found as its fifth week.
            Dim changes = nz.GetDaylightChanges(2026)
            Assert.Equal(New Date(2026, 9, 27, 2, 0, 0), changes.Start)
            ' End falls earlier in the year than Start, because in this zone daylight time ends in
            ' autumn and begins again in spring.
            Assert.Equal(New Date(2026, 4, 5, 3, 0, 0), changes.End)
            Assert.Equal(TimeSpan.FromHours(1), changes.Delta)

            ' For index 3 both changes fall at midnight.
            Dim absolute = app.GetTimeZoneFromIndex(3).GetDaylightChanges(2026)
            Assert.Equal({New Date(2026, 3, 22), New Date(2026, 9, 22)}, {absolute.Start, absolute.End})

            Dim utc = app.GetTimeZoneFromIndex(0)
            Assert.Equal(TimeSpan.Zero, utc.GetUtcOffset(Date.Now))
            Dim none = utc.GetDaylightChanges(2026)
            ' A zone without daylight time reports Date.MinValue for both changes and a zero
            ' delta.
            Assert.Equal({Date.MinValue, Date.MinValue}, {none.Start, none.End})
            Assert.Equal(TimeSpan.Zero, none.Delta)
            ' An unknown index throws ArgumentException instead of returning Nothing.
            Assert.Throws(Of ArgumentException)(Function() app.GetTimeZoneFromIndex(99))
        End Using
    End Sub

    <Fact>
    Public Sub ItemsSentByInfraredComeBack()
        ' Ui.Saved collects each item stored during the block; here those are the items received
        ' back.
        Dim received = Ui.Saved(Sub()
                                    Using app As New OutlookApplication()
                                        Dim appt = CType(app.Calendar.Items.AddNew(), Appointment)
                                        appt.Subject = "Beamed pass"
                                        Dim contact = CType(app.Contacts.Items.AddNew(), Contact)
                                        contact.LastName = "Beamed"
                                        Dim infrared = app.Infrared
                                        ' The items are queued unsaved; the send carries their
                                        ' current fields.
                                        infrared.AddItem(appt)
                                        infrared.AddItem(contact)
                                        infrared.SendToInfrared()
                                        ' Receiving stores each beamed item in the order it was
                                        ' sent: the appointment first, then the contact.
                                        app.ReceiveFromInfrared()
                                    End Using
                                End Sub)
        Assert.Equal(2, received.Count)
        Assert.StartsWith("Appointment ", received(0)("Kind"))
        Assert.Equal("Beamed pass", received(0)("Subject"))
        Assert.StartsWith("Contact ", received(1)("Kind"))
        Assert.Equal("Beamed", received(1)("LastName"))
    End Sub

End Class
