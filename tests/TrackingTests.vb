Imports System.Text.RegularExpressions

''' <summary>
''' T1 and T3: the satellite's position from the shipped elements, and the pass list of Form3 as
''' Form1's AOS menu opens it.
''' </summary>
Public Class TrackingTests
    Inherits CleanSettings

    <Fact>
    Public Sub ObserverUnderTheSatelliteSeesItOverhead()
        Dim main = Ui.Start()
        main.Dispose()
        Dim day As Single = FNday(2026, 12, 20), time As Single = 0.3F
        PROCsunvec(day, time)
        PROCsatvec(day, time)
        PROCrangevec(day, time)
        Dim lat As Single = DEG(SLAT), lon As Single = DEG(SLON), height As Single = 0
        Dim above As Single = CSng(RSat) - RE
        PROCinit_obs(lat, lon, height)
        PROCrangevec(day, time)
        Assert.InRange(DEG(EL), 88.0F, 90.0F)
        Assert.InRange(RS, above - 25, above + 25)
        Assert.InRange(above, 1400.0F, 1500.0F)

        ' A new local date on the same UTC date is taken up: here the zone moves a day back.
        Dim zone = Environment.GetEnvironmentVariable("TZ")
        Try
            Environment.SetEnvironmentVariable("TZ", "Pacific/Pago_Pago")
            TimeZoneInfo.ClearCachedData()
            ProcessTime()
            Assert.Equal(FNday(Date.Now.Year, Date.Now.Month, Date.Now.Day), Dnl)
        Finally
            Environment.SetEnvironmentVariable("TZ", zone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    Private Shared Function Rows(ByVal list As ListView) As List(Of String())
        Return list.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray()).ToList()
    End Function

    Private Shared Function Minutes(ByVal time As String) As Integer
        Return CInt(time.Split(":"c)(0)) * 60 + CInt(time.Split(":"c)(1))
    End Function

    <Fact>
    Public Sub PassesForOneDayInUtcAndLocalTime()
        Dim main = Ui.Start()
        Dim utc As List(Of String()) = Nothing, local As List(Of String()) = Nothing
        Dim afterReset As Integer = -1
        Ui.Run(Sub() Ui.Menu(main, "AOS"),
               Sub(f)
                   Dim list = Ui.Ctl(Of ListView)(f, "LView1")
                   Ui.Ctl(Of ComboBox)(f, "ComboBox1").SelectedIndex = 0
                   utc = Rows(list)
                   Ui.Ctl(Of Button)(f, "Button3").PerformClick()
                   ' The user opens and closes the days list after Reset: no scan runs again.
                   Ui.Ctl(Of ComboBox)(f, "ComboBox1").DroppedDown = True
                   Ui.Ctl(Of ComboBox)(f, "ComboBox1").DroppedDown = False
                   afterReset = list.Items.Count + list.Columns.Count
                   Ui.Click(Ui.Ctl(Of CheckBox)(f, "CheckBox1"))
                   Ui.Ctl(Of ComboBox)(f, "ComboBox1").SelectedIndex = 0
                   local = Rows(list)
                   f.Close()
                   f.Dispose()
               End Sub)
        main.Dispose()

        Assert.Equal(0, afterReset)
        Assert.True(LocalTime)
        Assert.NotEmpty(utc)
        Assert.Equal(utc.Count, local.Count)
        For n As Integer = 0 To utc.Count - 1
            Dim row = utc(n)
            Assert.Matches("^\d\d \w{3} \[\w{3}\]$", row(0))
            Assert.Matches("^\d\d:\d\d$", row(1))
            Assert.Matches("^\d+:\d\d$", row(2))
            Assert.InRange(CInt(row(3)), MinEl, 90)
            Assert.Equal((Minutes(row(1)) + 60 * TimeOffset + 1440) Mod 1440, Minutes(local(n)(1)))

            ' The elevation crosses zero at the listed AOS time, to within a scan step.
            Dim day As Single = Enumerable.Range(CInt(Dn) - 1, 3).First(Function(d) FNShtdate(d) = row(0))
            Dim aos As Single = Minutes(row(1)) / 1440.0F
            For Each k In {-3, 0, 3}
                Dim time As Single = aos + k / 1440.0F
                PROCsatvec(day, time)
                PROCrangevec(day, time)
                If k = 0 Then Assert.InRange(DEG(EL), -5.0F, 5.0F) Else Assert.Equal(Math.Sign(k), Math.Sign(DEG(EL)))
            Next
        Next
    End Sub

    ''' <summary>The passes of the given days from 21:36 UTC on 20 December, scanned on a thread of its own.</summary>
    Private Shared Function Scan(ByVal sat As String, ByVal lat As Single, ByVal days As Integer) As List(Of String())
        SatName = sat
        ReadElements()
        Dim lon As Single = 172.25F, height As Single = 0
        PROCinit_obs(lat, lon, height)
        Dn = FNday(2026, 12, 20)
        TN = 0.9F
        PROCsatvec(Dn, TN)
        PROCrangevec(Dn, TN)
        Using f As New Form3
            Ui.Ctl(Of CheckBox)(f, "CheckBox1").Checked = True
            Dim worker As New Threading.Thread(Sub() f.ProcAOS(days)) With {.IsBackground = True}
            worker.Start()
            Assert.True(worker.Join(TimeSpan.FromSeconds(60)), sat & ": the scan did not end")
            Return Rows(Ui.Ctl(Of ListView)(f, "LView1"))
        End Using
    End Function

    <Fact>
    Public Sub ScanEndsAfterTheLastDay()
        Ui.Start().Dispose()
        ' From 89 degrees north the ISS never rises.
        Assert.Empty(Scan("ISS", 89, 1))
        ' From Christchurch no AO-07 pass ends between 21:36 and midnight UTC for weeks.
        Dim days = Enumerable.Range(CInt(FNday(2026, 12, 20)), 3).Select(Function(d) FNShtdate(d)).ToList()
        Dim rows = Scan("AO-07", -43.5F, 1)
        Assert.NotEmpty(rows)
        Assert.All(rows, Sub(row) Assert.Contains(row(0), days))
    End Sub

    <Fact>
    Public Sub SatelliteMissingFromTheElementsIsReported()
        Store(Date.Now, "NOSUCH-1", "0000")
        Ui.Run(Sub() Ui.Start().Dispose())
        Assert.Equal({"NOSUCH-1 is not in " & IO.Path.Combine(PathName, "nasa.txt")}, Ui.Messages)
    End Sub

End Class
