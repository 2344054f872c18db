''' <summary>
''' T2: Form2 as Form1's Settings menu opens it. Each test removes the settings key it writes.
''' </summary>
Public Class SettingsTests
    Inherits CleanSettings

    ''' <summary>Opens Settings from the main window, fills the fields and presses Save.</summary>
    Private Shared Sub SaveSettings(ByVal main As Form, ByVal fields As Dictionary(Of String, String))
        ' Held outside the callback so that the form is disposed only after Ui.Run returns.
        Dim settings As Form = Nothing
        Ui.Run(Sub() Ui.Menu(main, "Settings"),
               Sub(f)
                   settings = f
                   For Each field In fields
                       ' Controls are found by name and filled through Text, which serves text
                       ' boxes and up-down controls alike.
                       Ui.Ctl(Of Control)(f, field.Key).Text = field.Value
                   Next
                   ' Button1 is Save; the test closes the form itself afterwards.
                   Ui.Ctl(Of Button)(f, "Button1").PerformClick()
                   f.Close()
               End Sub)
        settings.Dispose()
    End Sub

    <Fact>
    Public Sub SaveInTrialIsWrittenAndShownAgain()
        Dim main = Ui.Start()
        SaveSettings(main, New Dictionary(Of String, String) From {
            {"CallTxt", "ZL3TST"}, {"LatdegTxt", "43"}, {"Latmintxt", "5"}, {"DomainUpDown1", "S"},
            {"LondegTxt", "172"}, {"lonmintxt", "25"}, {"DomainUpDown2", "E"}, {"HghtTxt", "120"}, {"AOSel", "5"}})
        Assert.Equal({"Settings Saved"}, Ui.Messages)
        ' The degrees and minutes fields join as 43.5, and S makes the value negative; 172 with 25
        ' likewise gives 172.25 below.
        Assert.Equal("-43.5", Stored("Lat"))

        ' Reading the registry again refills the shared settings, showing that the saved values
        ' reach the rest of the program.
        Read_Registry()
        Assert.Equal("ZL3TST", ObsvLoc)
        Assert.Equal(-43.5F, ObsvLat)
        Assert.Equal(172.25F, ObsvLon)
        Assert.Equal(120.0F, ObsvHt)
        Assert.Equal(5, MinEl)
        ' No registration code was stored, so the program is still in its trial.
        Assert.True(Trial)

        Dim shown As New List(Of String)
        Dim settings As Form = Nothing
        Ui.Run(Sub() Ui.Menu(main, "Settings"),
               Sub(f)
                   settings = f
                   For Each name In {"CallTxt", "LatdegTxt", "Latmintxt", "DomainUpDown1", "LondegTxt", "lonmintxt", "HghtTxt", "AOSel"}
                       shown.Add(Ui.Ctl(Of Control)(f, name).Text)
                   Next
                   f.Close()
               End Sub)
        settings.Dispose()
        main.Dispose()
        ' Reopening the form splits the stored values back into degree and minute fields, with the
        ' sign shown as S.
        Assert.Equal({"ZL3TST", "43", "5", "S", "172", "25", "120", "5"}, shown)
    End Sub

    <Fact>
    Public Sub LetterInDegreesIsRefused()
        Dim main = Ui.Start()
        SaveSettings(main, New Dictionary(Of String, String) From {{"CallTxt", "ZL3TST"}, {"LatdegTxt", "4x"}})
        main.Dispose()
        ' A letter in the degrees field stops the save with a message, and nothing is written.
        Assert.Equal({"Invalid character in Lat Degrees entry."}, Ui.Messages)
        Assert.Null(Stored("Obs"))
    End Sub

    <Fact>
    Public Sub EmptyFieldsAreSavedAsZero()
        Dim main = Ui.Start()
        SaveSettings(main, New Dictionary(Of String, String) From {{"CallTxt", "ZL3TST"}, {"LatdegTxt", ""}, {"Latmintxt", ""}, {"HghtTxt", ""}, {"AOSel", ""}})
        main.Dispose()
        Assert.Equal({"Settings Saved"}, Ui.Messages)
        ' Empty fields are saved as zero rather than refused.
        Assert.Equal({"0", "0", "0"}, {Stored("Lat"), Stored("Hgt"), Stored("MinEl")})
    End Sub

    <Fact>
    Public Sub AfterTrialWrongCodeIsRefused()
        ' Settings stored ten days back with code 1234 put the program past its trial, as Trial
        ' then shows.
        Store(Date.Now.AddDays(-10), "AO-07", "1234")
        Dim main = Ui.Start()
        Assert.False(Trial)
        SaveSettings(main, New Dictionary(Of String, String) From {{"HghtTxt", "200"}, {"RegNoTxt", "5678"}})
        main.Dispose()
        Assert.Equal({"UnRegistered Version settings cannot be saved"}, Ui.Messages)
        ' The height stays at the stored 90 and the code at 1234: nothing is written when the
        ' entered code does not match.
        Assert.Equal("90", Stored("Hgt"))
        Assert.Equal("1234", Stored("Reg"))
    End Sub

End Class
