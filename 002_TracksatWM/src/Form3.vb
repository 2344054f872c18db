Imports TelvoNix.Poom
Public Class Form3

    Public Sub Combo_Load()
        Dim i As Integer
        ComboBox1.Items.Clear()
        ComboBox1.Text = ""
        For i = 1 To 7
            ComboBox1.Items.Add(i)
        Next i
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        ProcAOS(ComboBox1.SelectedItem)
        ' Columns are added on every ProcAOS call. Disabling the combo stops a second selection
        ' from adding them again until Reset clears the view.
        ComboBox1.Enabled = False
    End Sub

    ' Whether the list was made in UTC, whatever CheckBox1 shows now.
    Private ListInUtc As Boolean

    Public Sub ProcAOS(ByVal NoDays As Integer)
        Dim AosH, AosM, DurM, DurH As String
        Dim EL1, DNA1, DNAA As Single
        Dim TNAn As Single
        Dim X, Y As Single
        Dim DurDays As Single
        Dim MaxElsS As String

        'work out time offset to anouncedue Hrs-+ valid for
        'N.s hemisphere only
        Dim OT As Single
        ' TimeOffset hours as a fraction of a day. For example, 1 h gives 0.0417.
        OT = TimeOffset / 24

        NoPts = 100

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        'start at dawn
        DNA = Dn
        TNA = TN

        'make search increment so that NoPts are sampled in a pass
        'say about 100 for accurate results
        Dim AOSInc As Single
        ' One orbit spans 2π/MMS in the same day-fraction units as TNA, so each step is 1/NoPts of
        ' an orbit. For example, a 0.07-day orbit gives steps of 0.0007 day, about one minute.
        AOSInc = (1 / (MMS / (2 * PI))) / NoPts

        'show times/date first
        LView1.View = System.Windows.Forms.View.Details
        LView1.CheckBoxes = True
        LView1.FullRowSelect = True

        ListInUtc = CheckBox1.Checked
        LView1.Columns.Add("Date [day]", 101, HorizontalAlignment.Left)
        LView1.Columns.Add("AOS", 44, HorizontalAlignment.Left)
        LView1.Columns.Add("Dur'n", 41, HorizontalAlignment.Left)
        LView1.Columns.Add("Elv'n", 38, HorizontalAlignment.Left)

        ' After this loop DNA is at or past Dn + NoDays. The loop below adds the passes between
        ' midnight and TN on that last day. A satellite that never rises, or never sets, ends
        ' each search two days past the last day.
        While DNA < Dn + NoDays
            SystemIdleTimerReset()      'keep window from dissapearing 
            ' on appt pocket prior to 2002
            While DEG(EL) < 0 And DNA < Dn + NoDays + 2
                TNA = TNA + AOSInc
                If TNA >= 1 Then
                    TNA = TNA - 1
                    DNA = DNA + 1
                End If
                PROCsatvec(DNA, TNA)
                PROCrangevec(DNA, TNA)
            End While
            X = TNA
            TNAn = TNA
            DNAA = DNA
            DNA1 = DNA
            ' The local shift changes only the displayed day DNAA and time X. DNA and TNA stay in
            ' UTC so the scan carries on correctly.
            If Not CheckBox1.Checked Then
                'correction for northern hemisphere time change to local
                X = X + OT
                If X >= 1 Then
                    DNAA = DNAA + 1
                    X = X - 1
                End If
                If X < 0 Then
                    DNAA = DNAA - 1
                    X = X + 1
                End If
            End If
            ' AosH holds the hour and AosM the minute. For example, X = 0.5625 gives 13.5, which
            ' shows as "13:30".
            AosH = Int(1440 * X / 60)
            AosM = Int((1440 * X / 60 - AosH) * 60)
            If Len(AosH) < 2 Then
                AosH = "0" & AosH
            End If
            If Len(AosM) < 2 Then
                AosM = "0" & AosM
            End If
            'get max el
            EL1 = DEG(EL)
            While DEG(EL) > 0 And DNA < Dn + NoDays + 2	 'got a pass!
                TNA = TNA + AOSInc
                If TNA >= 1 Then
                    DNA = DNA + 1
                    TNA = TNA - 1
                End If
                PROCsatvec(DNA, TNA)
                PROCrangevec(DNA, TNA)
                X = DEG(EL)
                If X > EL1 Then EL1 = X
            End While
            ' Passes below MinEl are still stepped through so the scan moves past them, but they
            ' are not listed.
            If EL1 > MinEl Then
                Y = TNA
                ' A pass that crosses midnight wrapped TNA back below 1, so add a day before
                ' subtracting. For example, AOS at 0.99 and LOS at 0.01 gives 1.01 - 0.99 = 0.02
                ' day.
                If DNA = DNA1 Then
                    DurDays = Y - TNAn
                Else
                    Y = Y + 1
                    DurDays = Y - TNAn
                End If
                ' DurH is whole hours and DurM the remaining minutes. For example, 0.02 day is
                ' 0.48 h, which shows as "0:28".
                DurH = Int(1440 * DurDays / 60)
                DurM = Int((1440 * DurDays / 60 - DurH) * 60)
                If Len(DurM) < 2 Then
                    DurM = "0" & DurM
                End If
                'check for out of sight
                EL1 = FormatNumber(EL1, 0)
                If EL1 > 90 Then
                    MaxElsS = "--"
                Else
                    MaxElsS = EL1
                End If
                'record date, time, duration and max-el
                Dim LI As New ListViewItem()
                LI.Text = FNShtdate(DNAA)
                LI.SubItems.Add(AosH + ":" + AosM)
                LI.SubItems.Add(DurH + ":" + DurM)
                LI.SubItems.Add(MaxElsS)
                LView1.Items.Add(LI)
            End If
        End While

        While TNA < TN And DNA = Dn + NoDays 'display remaining times in last day
            While DEG(EL) < 0 And DNA < Dn + NoDays + 2
                TNA = TNA + AOSInc
                If TNA >= 1 Then
                    TNA = TNA - 1
                    DNA = DNA + 1
                End If
                PROCsatvec(DNA, TNA)
                PROCrangevec(DNA, TNA)
            End While
            X = TNA
            TNAn = TNA
            DNAA = DNA
            DNA1 = DNA
            If Not CheckBox1.Checked Then
                'correction for northern hemisphere time change to local
                X = X + OT
                If X >= 1 Then
                    DNAA = DNAA + 1
                    X = X - 1
                End If
                If X < 0 Then
                    DNAA = DNAA - 1
                    X = X + 1
                End If
            End If
            AosH = Int(1440 * X / 60)
            AosM = Int((1440 * X / 60 - AosH) * 60)
            If Len(AosH) < 2 Then
                AosH = "0" & AosH
            End If
            If Len(AosM) < 2 Then
                AosM = "0" & AosM
            End If

            'get max el
            EL1 = DEG(EL)
            While DEG(EL) > 0 And DNA < Dn + NoDays + 2	 'got a pass!
                TNA = TNA + AOSInc
                If TNA >= 1 Then
                    DNA = DNA + 1
                    TNA = TNA - 1
                End If
                PROCsatvec(DNA, TNA)
                PROCrangevec(DNA, TNA)
                X = DEG(EL)
                If X > EL1 Then EL1 = X
            End While
            If EL1 > MinEl Then
                Y = TNA
                If DNA = DNA1 Then
                    DurDays = Y - TNAn
                Else
                    Y = Y + 1
                    DurDays = Y - TNAn
                End If
                DurH = Int(1440 * DurDays / 60)
                DurM = Int((1440 * DurDays / 60 - DurH) * 60)
                If Len(DurM) < 2 Then
                    DurM = "0" & DurM
                End If
                'check for out of sight
                EL1 = FormatNumber(EL1, 0)
                If EL1 > 90 Then
                    MaxElsS = "--"
                Else
                    MaxElsS = EL1
                End If
                'record date, time, duration and max-el
                Dim LI As New ListViewItem()
                LI.Text = FNShtdate(DNAA)
                LI.SubItems.Add(AosH + ":" + AosM)
                LI.SubItems.Add(DurH + ":" + DurM)
                LI.SubItems.Add(MaxElsS)
                LView1.Items.Add(LI)
            End If
        End While

        'restore sat and rge vars

        PROCsatvec(Dn, TN)
        PROCrangevec(Dn, TN)

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub Form3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Satellite AOS:" & SatName
        Combo_Load()
        If RegVer Or Trial Then
            Button2.Visible = True
        End If
        Label4.Text = CStr(MinEl)
        ' A checked CheckBox1 means UTC, the inverse of LocalTime. CheckBox1_Click writes the
        ' choice back.
        If LocalTime = False Then
            CheckBox1.Checked = True
        Else
            CheckBox1.Checked = False
        End If
    End Sub


    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        LView1.FullRowSelect = True
        Dim ADate, ADur, ATime, AEl As String
        Dim i As Integer
        For i = 0 To LView1.Items.Count - 1
            If LView1.Items(i).Checked Then
                ADate = LView1.Items(i).Text()
                ATime = LView1.Items(i).SubItems(1).Text()
                ADur = LView1.Items(i).SubItems(2).Text()
                AEl = LView1.Items(i).SubItems(3).Text()
                Add_Apntmnt(ADate, ATime, ADur, AEl)
            End If
        Next
    End Sub

    Private Sub Add_Apntmnt(ByVal ADate As String, ByVal ATime As String, ByVal ADur As String, ByVal AEl As String)
        Dim OLdate, OLtime As Date
        Dim OLdur As TimeSpan
        ' This parses the strings shown in the list back into values: the date's day and month,
        ' without the bracketed weekday. TimeSpan.Parse reads "0:28" as 28 minutes.
        OLdate = FormatDateTime(Mid(ADate, 1, 6))
        OLtime = FormatDateTime(ATime)
        OLdur = TimeSpan.Parse(ADur)
        Dim SpanTime As Double
        SpanTime = TimeOffset
        ' A list made in UTC gets TimeOffset hours added for the calendar. Local times are
        ' already local.
        If Not ListInUtc Then
            SpanTime = 0
        End If
        Dim StartDateTime As Date
        StartDateTime = FormatDateTime(CStr(OLdate) & " " & CStr(OLtime))
        Dim StartDateTime2 As Date
        StartDateTime2 = DateAdd(DateInterval.Hour, SpanTime, StartDateTime)
        ' A new OutlookApplication is opened and disposed for each checked pass.
        Using poomApp As New OutlookApplication()
            Dim newAppt As Appointment =
              CType(poomApp.Calendar.Items.AddNew, Appointment)
            newAppt.Subject = "TrackSat/WM AOS: " & SatName
            newAppt.Start = StartDateTime2
            newAppt.Duration = OLdur
            newAppt.Body = SatName & " is due to make a pass with a maximum elevation of " & AEl & " degrees"
            newAppt.Save()
            newAppt.Display()
        End Using
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ComboBox1.Enabled = True
        Combo_Load()
        ' ListView.Clear removes the columns as well as the items, so the next ProcAOS can add
        ' them afresh.
        LView1.Clear()
    End Sub

    Private Sub CheckBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.Click
        If CheckBox1.Checked Then
            LocalTime = False
        Else
            LocalTime = True
        End If
    End Sub

End Class
