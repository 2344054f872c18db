Partial Class Form2
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Private WithEvents Button1 As System.Windows.Forms.Button
    Private WithEvents CallTxt As System.Windows.Forms.TextBox
    Private WithEvents HghtTxt As System.Windows.Forms.TextBox
    Private WithEvents RegNoTxt As System.Windows.Forms.TextBox
    Private WithEvents LatdegTxt As System.Windows.Forms.TextBox
    Private WithEvents LondegTxt As System.Windows.Forms.TextBox
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents DomainUpDown1 As System.Windows.Forms.DomainUpDown
    Private WithEvents DomainUpDown2 As System.Windows.Forms.DomainUpDown
    Private WithEvents Latmintxt As System.Windows.Forms.TextBox
    Private WithEvents lonmintxt As System.Windows.Forms.TextBox
    Private WithEvents Label6 As System.Windows.Forms.Label
    Private WithEvents Label7 As System.Windows.Forms.Label
    Private WithEvents Label9 As System.Windows.Forms.Label
    Private WithEvents Label10 As System.Windows.Forms.Label
    Private WithEvents AOSel As System.Windows.Forms.TextBox
    Private WithEvents Label11 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.CallTxt = New System.Windows.Forms.TextBox()
        Me.RegNoTxt = New System.Windows.Forms.TextBox()
        Me.LatdegTxt = New System.Windows.Forms.TextBox()
        Me.LondegTxt = New System.Windows.Forms.TextBox()
        Me.HghtTxt = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.DomainUpDown1 = New System.Windows.Forms.DomainUpDown()
        Me.DomainUpDown2 = New System.Windows.Forms.DomainUpDown()
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu()
        Me.Latmintxt = New System.Windows.Forms.TextBox()
        Me.lonmintxt = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.AOSel = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(104, 161)
        Me.Button1.Size = New System.Drawing.Size(56, 23)
        Me.Button1.Text = "Save"
        '
        'CallTxt
        '
        Me.CallTxt.Location = New System.Drawing.Point(112, 8)
        Me.CallTxt.Size = New System.Drawing.Size(104, 20)
        Me.CallTxt.Text = ""
        '
        'RegNoTxt
        '
        Me.RegNoTxt.Location = New System.Drawing.Point(112, 32)
        Me.RegNoTxt.Size = New System.Drawing.Size(112, 20)
        Me.RegNoTxt.Text = "Unregistered"
        '
        'LatdegTxt
        '
        Me.LatdegTxt.Location = New System.Drawing.Point(80, 72)
        Me.LatdegTxt.Size = New System.Drawing.Size(24, 20)
        Me.LatdegTxt.Text = "dd"
        '
        'LondegTxt
        '
        Me.LondegTxt.Location = New System.Drawing.Point(80, 96)
        Me.LondegTxt.Size = New System.Drawing.Size(32, 20)
        Me.LondegTxt.Text = "ddd"
        '
        'HghtTxt
        '
        Me.HghtTxt.Location = New System.Drawing.Point(184, 120)
        Me.HghtTxt.Size = New System.Drawing.Size(40, 20)
        Me.HghtTxt.Text = "mmm"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(48, 8)
        Me.Label1.Size = New System.Drawing.Size(56, 24)
        Me.Label1.Text = "Callsign:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 32)
        Me.Label2.Size = New System.Drawing.Size(96, 16)
        Me.Label2.Text = "Registration code:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(24, 72)
        Me.Label3.Size = New System.Drawing.Size(56, 16)
        Me.Label3.Text = "Latitude:"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 96)
        Me.Label4.Size = New System.Drawing.Size(64, 16)
        Me.Label4.Text = "Longitude:"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(48, 121)
        Me.Label5.Size = New System.Drawing.Size(120, 16)
        Me.Label5.Text = "Height ASL: (metres)"
        '
        'DomainUpDown1
        '
        Me.DomainUpDown1.Location = New System.Drawing.Point(184, 72)
        Me.DomainUpDown1.Size = New System.Drawing.Size(48, 20)
        '
        'DomainUpDown2
        '
        Me.DomainUpDown2.Location = New System.Drawing.Point(184, 96)
        Me.DomainUpDown2.Size = New System.Drawing.Size(48, 20)
        '
        'Latmintxt
        '
        Me.Latmintxt.Location = New System.Drawing.Point(128, 72)
        Me.Latmintxt.Size = New System.Drawing.Size(40, 20)
        Me.Latmintxt.Text = "mmm"
        '
        'lonmintxt
        '
        Me.lonmintxt.Location = New System.Drawing.Point(128, 96)
        Me.lonmintxt.Size = New System.Drawing.Size(40, 20)
        Me.lonmintxt.Text = "mmm"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(112, 64)
        Me.Label6.Size = New System.Drawing.Size(16, 16)
        Me.Label6.Text = "o"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(112, 88)
        Me.Label7.Size = New System.Drawing.Size(16, 16)
        Me.Label7.Text = "o"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(80, 56)
        Me.Label9.Size = New System.Drawing.Size(24, 16)
        Me.Label9.Text = "ddd"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(128, 56)
        Me.Label10.Size = New System.Drawing.Size(40, 16)
        Me.Label10.Text = "mmm"
        '
        'AOSel
        '
        Me.AOSel.Location = New System.Drawing.Point(184, 144)
        Me.AOSel.Size = New System.Drawing.Size(24, 20)
        Me.AOSel.Text = "1"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(8, 145)
        Me.Label11.Size = New System.Drawing.Size(168, 16)
        Me.Label11.Text = "Minimum elevation for AOS:"
        '
        'Form2
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.ClientSize = New System.Drawing.Size(240, 298)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.AOSel)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.lonmintxt)
        Me.Controls.Add(Me.Latmintxt)
        Me.Controls.Add(Me.DomainUpDown2)
        Me.Controls.Add(Me.DomainUpDown1)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.HghtTxt)
        Me.Controls.Add(Me.LondegTxt)
        Me.Controls.Add(Me.LatdegTxt)
        Me.Controls.Add(Me.RegNoTxt)
        Me.Controls.Add(Me.CallTxt)
        Me.Controls.Add(Me.Button1)
        Me.Menu = Me.MainMenu1
        Me.Text = "Observer Settings"

    End Sub

End Class
