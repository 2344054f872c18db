Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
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
    End Sub

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        My.Forms.Form2.ShowDialog()
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        My.Forms.Form3.ShowDialog()
    End Sub

End Class
