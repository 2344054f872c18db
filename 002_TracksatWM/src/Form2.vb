''' <summary>
''' Lets the user view and edit the observer's location settings on a Windows CE device. On load it
''' splits the shared latitude, longitude and height values into degree, fraction and hemisphere
''' fields. On Button1 it checks those fields, rebuilds the numbers, passes them to PROCinit_obs and
''' saves them with Write_Registry when the registration code matches or Trial is set. Values move
''' through shared module-level variables such as ObsvLat, ObsvLon, ObsvHt, MinEl, RegNo and RegVer
''' rather than parameters. An InputPanel created in Load is enabled while the form is open and
''' disabled on save or close.
''' </summary>
Public Class Form2

    ''' <summary>
    ''' Created in Form2_Load, so Button1_Click and Form2_Closing rely on Load having run first.
    ''' </summary>
    Private inputPanel As Microsoft.WindowsCE.Forms.InputPanel

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub SaveSettings()
        Dim latstring, lonstring, lonhem, lathem As String
        Dim culture As New System.Globalization.CultureInfo("en-US", False)
        ' Only digits pass, so minus signs and points are rejected and the sign comes from the
        ' hemisphere selectors. An empty field passes this check and counts as 0.
        For Each ch As Char In Me.Latmintxt.Text
            If Char.IsDigit(ch) = False Then
                MessageBox.Show("Invalid character in Lat Minutes entry.")
                Exit Sub
            End If
        Next
        For Each ch As Char In Me.lonmintxt.Text
            If Char.IsDigit(ch) = False Then
                MessageBox.Show("Invalid character in Lon Minutes entry.")
                Exit Sub
            End If
        Next
        For Each ch As Char In Me.LatdegTxt.Text
            If Char.IsDigit(ch) = False Then
                MessageBox.Show("Invalid character in Lat Degrees entry.")
                Exit Sub
            End If
        Next
        For Each ch As Char In Me.LondegTxt.Text
            If Char.IsDigit(ch) = False Then
                MessageBox.Show("Invalid character in Lon Degrees entry.")
                Exit Sub
            End If
        Next
        For Each ch As Char In Me.HghtTxt.Text
            If Char.IsDigit(ch) = False Then
                MessageBox.Show("Invalid character in Height entry.")
                Exit Sub
            End If
        Next
        For Each ch As Char In Me.AOSel.Text
            If Char.IsDigit(ch) = False Then
                MessageBox.Show("Invalid character in AOS Elevation entry.")
                Exit Sub
            End If
        Next
        ' The minutes text becomes the decimal fraction of the degrees, not sixtieths: degrees 51
        ' and minutes 30 give "051.30", which parses as 51.3. The leading "0" keeps an empty
        ' degrees field parseable.
        latstring = "0" & LatdegTxt.Text & "." & Latmintxt.Text

        lonstring = "0" & LondegTxt.Text & "." & lonmintxt.Text
        lathem = DomainUpDown1.Text
        lonhem = DomainUpDown2.Text
        ' A southern or western choice only prefixes a minus, so "S" with "012.75" becomes
        ' "-012.75", that is -12.75.
        If lathem = "S" Then latstring = "-" & latstring
        If lonhem = "W" Then lonstring = "-" & lonstring

        ObsvLoc = CallTxt.Text
        ' Parsing with the en-US culture makes "." the decimal separator whatever the device
        ' locale is.
        ObsvLat = Convert.ToSingle(latstring, culture.NumberFormat)
        ObsvLon = Convert.ToSingle(lonstring, culture.NumberFormat)
        ObsvHt = Convert.ToSingle("0" & HghtTxt.Text, culture.NumberFormat)
        MinEl = CInt("0" & AOSel.Text)
        RegNo = RegNoTxt.Text

        ' The parsed values are copied into LA, LO and HT before PROCinit_obs is called with them.
        LA = ObsvLat
        LO = ObsvLon
        HT = ObsvHt
        PROCinit_obs(LA, LO, HT)
        RegName = ObsvLoc
        ' Registration is recomputed from the entered code on every save, so editing the name or
        ' the code can turn RegVer off.
        If RegNo = GenerateRegCode(RegName) Then
            RegVer = True
        Else
            RegVer = False
        End If
        If RegVer Or Trial Then
            Write_Registry()
            MsgBox(" Settings Saved ", , "Saved")
        Else
            MsgBox(" UnRegistered Version settings cannot be saved ", , "Unregistered")
        End If

        ' Map180 and SetSav are set whether or not the settings were written. Map180 is true when
        ' the longitude lies beyond ±90, for example -120.
        If ObsvLon > 90 Or ObsvLon < -90 Then Map180 = True Else Map180 = False
        SetSav = True
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        SaveSettings()
        inputPanel.Enabled = False
    End Sub

    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer
        Dim Latdegs, LatMins, LATstring, LatHem, LonHem, LondegS, LonMinS, LONstring As String
        Dim culture As New System.Globalization.CultureInfo("en-US", False)

        CallTxt.Text = ObsvLoc
        ' Converting with en-US keeps "." as the separator, so the split below can find it.
        LATstring = System.Convert.ToString(ObsvLat, culture.NumberFormat)
        LONstring = System.Convert.ToString(ObsvLon, culture.NumberFormat)
        If Mid(LATstring, 1, 1) = "-" Then
            LatHem = "S"
            LATstring = LATstring.TrimStart("-"c)
        Else : LatHem = "N"
        End If
        If Mid(LONstring, 1, 1) = "-" Then
            LonHem = "W"
            LONstring = LONstring.TrimStart("-"c)
        Else : LonHem = "E"
        End If

        ' Splits at the first point, which mirrors SaveSettings: for "12.75", i=3, degrees are
        ' Mid(1,2)="12", then i=4 and minutes are Mid(4)="75". With no point the whole string is
        ' degrees and minutes become "0".
        i = InStr(LATstring, ".")
        If i = 0 Then
            Latdegs = LATstring
            LatMins = "0"
        Else
            i = i - 1
            Latdegs = Mid(LATstring, 1, i)
            i = i + 2
            LatMins = Mid(LATstring, i)
        End If
        i = InStr(LONstring, ".")
        If i = 0 Then
            LondegS = LONstring
            LonMinS = "0"
        Else
            i = i - 1
            LondegS = Mid(LONstring, 1, i)
            i = i + 2
            LonMinS = Mid(LONstring, i)
        End If

        LatdegTxt.Text = Latdegs
        LondegTxt.Text = LondegS
        Latmintxt.Text = LatMins
        lonmintxt.Text = LonMinS

        DomainUpDown1.Text = LatHem
        DomainUpDown2.Text = LonHem
        HghtTxt.Text = System.Convert.ToString(ObsvHt, culture.NumberFormat)
        If RegVer Then
            RegNoTxt.Text = RegNo
        Else
            RegNoTxt.Text = "Unregistered"
        End If

        Menu = New System.Windows.Forms.MainMenu 'Hide menubar
        inputPanel = New Microsoft.WindowsCE.Forms.InputPanel
        inputPanel.Enabled = True

        ' SaveSettings only checks for "S" and "W", so any other text in these selectors counts as
        ' north or east.
        DomainUpDown1.Items.Add("N")
        DomainUpDown1.Items.Add("S")
        DomainUpDown2.Items.Add("E")
        DomainUpDown2.Items.Add("W")
        ' MinEl is an integer and is converted implicitly to text here.
        AOSel.Text = MinEl
    End Sub

    Private Sub Form2_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Turns off the input panel enabled in Load when the form closes.
        inputPanel.Enabled = False
    End Sub
End Class
