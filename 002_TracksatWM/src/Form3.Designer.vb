Partial Class Form3
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Button2 As System.Windows.Forms.Button
    Private WithEvents LView1 As System.Windows.Forms.ListView
    Private WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Private WithEvents Button3 As System.Windows.Forms.Button
    Private WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents Label4 As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Button2 = New System.Windows.Forms.Button
        Me.LView1 = New System.Windows.Forms.ListView
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.Button3 = New System.Windows.Forms.Button
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(0, 7)
        Me.Label1.Size = New System.Drawing.Size(112, 16)
        Me.Label1.Text = "Show AOS for :"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(120, 7)
        Me.Label2.Size = New System.Drawing.Size(96, 16)
        Me.Label2.Text = "days, Min elev'n:"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(168, 268)
        Me.Button2.Size = New System.Drawing.Size(60, 24)
        Me.Button2.Text = "Calendar"
        Me.Button2.Visible = False
        '
        'LView1
        '
        Me.LView1.CheckBoxes = True
        Me.LView1.Location = New System.Drawing.Point(0, 24)
        Me.LView1.Size = New System.Drawing.Size(240, 240)
        Me.LView1.View = System.Windows.Forms.View.Details
        '
        'ComboBox1
        '
        Me.ComboBox1.Location = New System.Drawing.Point(80, 3)
        Me.ComboBox1.Size = New System.Drawing.Size(40, 21)
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(8, 268)
        Me.Button3.Size = New System.Drawing.Size(56, 24)
        Me.Button3.Text = "Reset"
        '
        'CheckBox1
        '
        Me.CheckBox1.Location = New System.Drawing.Point(88, 272)
        Me.CheckBox1.Size = New System.Drawing.Size(16, 16)
        Me.CheckBox1.Text = "CheckBox1"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(104, 272)
        Me.Label3.Size = New System.Drawing.Size(40, 16)
        Me.Label3.Text = "UTC"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(216, 7)
        Me.Label4.Size = New System.Drawing.Size(24, 16)
        '
        'Form3
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.ClientSize = New System.Drawing.Size(240, 298)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.LView1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Text = "Sattelite AOS:"

    End Sub

#End Region

End Class
