''' <summary>
''' Main window: on load it reads the stored settings, checks the registration code against the
''' callsign, sets up the observer position and, if orbital elements load, starts a timer. Each tick
''' recomputes time, sun, satellite, eclipse and range vectors in that order and shows local or UTC
''' time, azimuth and elevation, range, the sub-satellite point and eclipse status, read from shared
''' variables those routines set. The menus open the settings dialog and the pass list; the pass
''' list is disabled when no elements were read.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set before anything else, since the element file is looked for in this folder.
        PathName = System.IO.Path.GetDirectoryName(GetType(Form1).Assembly.Location)
        Read_Registry()
        ' The stored code is checked against the callsign as Form2's SaveSettings does, so a
        ' registered user stays registered.
        RegName = ObsvLoc
        If RegNo = GenerateRegCode(RegName) Then
            RegVer = True
        Else
            RegVer = False
        End If
        LA = ObsvLat
        LO = ObsvLon
        HT = ObsvHt
        PROCinit_obs(LA, LO, HT)
        Label1.Text = SatName
        ' Without elements nothing is tracked, and AOS would scan from zeros.
        If ReadElements() Then
            ' One tick runs at once, so the labels are filled before the timer's first interval
            ' elapses.
            Timer1_Tick(Me, EventArgs.Empty)
            Timer1.Enabled = True
        Else
            MenuItem2.Enabled = False
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim SubLon As Single
        ProcessTime()
        PROCsunvec(Dn, TN)
        PROCsatvec(Dn, TN)
        PROCecl_test()
        PROCrangevec(Dn, TN)
        If LocalTime Then
            Label2.Text = StrDatel & " " & StrTimel
        Else
            Label2.Text = StrDateu & " " & StrTimeu & " UTC"
        End If
        Label3.Text = "Az " & FormatNumber(DEG(AZ), 1) & "  El " & FormatNumber(DEG(EL), 1)
        Label4.Text = "Range " & FormatNumber(RS, 0) & " km"
        SubLon = DEG(SLON)
        ' Keeps the shown longitude within -180 to 180: a sub-satellite longitude of 200 degrees
        ' east is shown as -160.
        If SubLon > 180 Then SubLon = SubLon - 360
        Label5.Text = "Lat " & FormatNumber(DEG(SLAT), 1) & "  Lon " & FormatNumber(SubLon, 1)
        Label6.Text = ECLS
    End Sub

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        My.Forms.Form2.ShowDialog()
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        My.Forms.Form3.ShowDialog()
    End Sub

End Class
