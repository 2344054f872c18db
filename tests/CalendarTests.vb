''' <summary>
''' T4: Form3's Calendar button, as Form1's AOS menu opens it, stores the checked passes on the
''' device stand-in, which writes each saved item to DEVICE_STORE_LOG.
''' </summary>
Public Class CalendarTests
    Inherits CleanSettings

    <Fact>
    Public Sub CheckedPassesBecomeAppointments()
        ' The cells of each checked row are kept so the saved appointments can be compared with
        ' what the list showed.
        Dim rows As New List(Of String())
        ' Ui.Saved runs the whole session and returns the items saved during it, in order, each as
        ' a map of field names to text.
        Dim stored = Ui.Saved(Sub()
                                  Dim main = Ui.Start()
                                  Ui.Run(Sub() Ui.Menu(main, "AOS"),
                                         Sub(f)
                                             ' Picking the first days entry fills the pass list
                                             ' that the next lines take rows from.
                                             Ui.Ctl(Of ComboBox)(f, "ComboBox1").SelectedIndex = 0
                                             For Each item In Ui.Ctl(Of ListView)(f, "LView1").Items.Cast(Of ListViewItem).Take(2)
                                                 item.Checked = True
                                                 rows.Add(item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray())
                                             Next
                                             ' Button2 is the Calendar button; it stores one
                                             ' appointment for each checked row.
                                             Ui.Ctl(Of Button)(f, "Button2").PerformClick()
                                             f.Close()
                                             f.Dispose()
                                         End Sub)
                                  main.Dispose()
                              End Sub)
        Assert.Equal(2, rows.Count)
        Assert.Equal(2, stored.Count)
        For n As Integer = 0 To 1
            Dim row = rows(n)
            ' The list shows UTC, so the calendar gets the time shifted by TimeOffset.
            Dim start = Date.ParseExact(row(0).Substring(0, 6) & " " & Date.Today.Year & " " & row(1), "dd MMM yyyy HH:mm", Globalization.CultureInfo.InvariantCulture).AddHours(TimeOffset)
            Assert.StartsWith("Appointment ", stored(n)("Kind"))
            Assert.Equal("TrackSat/WM AOS: AO-07", stored(n)("Subject"))
            Assert.Equal(start.ToString("yyyy-MM-dd HH:mm"), stored(n)("Start"))
            ' Duration is compared in whole minutes: a listed length of 0:21 parses to 21 minutes.
            Assert.Equal(CStr(TimeSpan.Parse(row(2)).TotalMinutes), stored(n)("Duration"))
            Assert.Equal("AO-07 is due to make a pass with a maximum elevation of " & row(3) & " degrees", stored(n)("Body"))
        Next
    End Sub

End Class
