''' <summary>
''' Drives Form1's instrument handlers through Click and checks what they leave in a ProgramFolder,
''' whose device folder acts as the instrument's file system, and the message texts that
''' DialogAnswers collected. Each test makes ProgramFolder before DialogAnswers and the form, so the
''' adb tools and the device tree exist when a handler runs. Replies are queued in the order the
''' handler opens its dialogs. With connected:=False no storage folder is made, so transfers find no
''' instrument. Commands sent to the instrument's shell are read back through ShellLog.
''' </summary>
Public Class AdbTests
    <Fact>
    Public Sub PullDataCopiesEveryResultsDatabase()
        Using program As New ProgramFolder(), answers As New DialogAnswers()
            IO.File.WriteAllText(Path.Combine(program.Storage, "results.db"), "one")
            IO.File.WriteAllText(Path.Combine(program.Storage, "results_2.db"), "two")
            ' Two results databases and one profiles database: the export must take both results
            ' files and leave profiles.db behind.
            IO.File.WriteAllText(Path.Combine(program.Storage, "profiles.db"), "profiles")

            Click(New SurfaceLab.Form1(), "PullDataButton_Click")

            ' Single fails when the handler made no export folder or more than one, so this also
            ' checks that one click exports once.
            Dim export = Directory.GetDirectories(program.Folder, "export_*").Single()
            ' Names are sorted first, so the comparison does not depend on the order the directory
            ' is listed in.
            Assert.Equal({"results.db", "results_2.db"}, Directory.GetFiles(export).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n))
            Assert.Equal("two", IO.File.ReadAllText(Path.Combine(export, "results_2.db")))
            Assert.Contains("Data transfer completed", answers.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub PullDataWithoutDatabasesSaysSo()
        Using program As New ProgramFolder(), answers As New DialogAnswers()
            Click(New SurfaceLab.Form1(), "PullDataButton_Click")

            ' With an empty storage folder this notice must be the only message box, and no export
            ' folder may be created.
            Assert.Equal({"No databases found."}, answers.Messages)
            Assert.Empty(Directory.GetDirectories(program.Folder, "export_*"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateInstallsThePackageAndStartsTheApp()
        Dim update = Path.Combine(NewFolder(), "tool.sa_update")
        IO.File.WriteAllText(update, "package")
        ' The single reply goes to the handler's file dialog, so the handler installs the file
        ' written above as temp.apk.
        Using program As New ProgramFolder(), answers As New DialogAnswers(update)
            Click(New SurfaceLab.Form1(), "UpdateSAButton_Click")

            Assert.Equal("package", IO.File.ReadAllText(Path.Combine(program.Device, "data", "app", "temp.apk")))
            ' The start command may reach the shell log after Click returns, so the UI is pumped
            ' for up to 10 seconds until the log has something in it.
            Pump(Function() program.ShellLog() <> "", 10)
            Assert.Contains("am start -n BELVILOR.SurfaceAnalyst/BELVILOR.SurfaceAnalyst.main", program.ShellLog())
            Assert.Equal({"Update complete."}, answers.Messages)
            Assert.True(IO.File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".android", "adbkey.pub")))
            ' The form must be hidden again by the time the handler returns, even on success.
            Assert.False(SurfaceLab.My.Forms.Form2.Visible)
        End Using
    End Sub

    ' adb's exit code 1 (here: no instrument) restarts the install once; its failure is reported.
    <Fact>
    Public Sub UpdateThatFailsReportsTheFailure()
        Dim update = Path.Combine(NewFolder(), "tool.sa_update")
        IO.File.WriteAllText(update, "package")
        Using program As New ProgramFolder(connected:=False), answers As New DialogAnswers(update)
            Click(New SurfaceLab.Form1(), "UpdateSAButton_Click")

            ' One message only: the restarted install must not show a box of its own before the
            ' final report.
            Assert.Equal({"Error exit code [1] please write down the error code and contact BELVILOR"}, answers.Messages)
            Assert.False(SurfaceLab.My.Forms.Form2.Visible)
        End Using
    End Sub

    ' Pull profiles, Pull log and Pull settings each copy their database into the chosen folder.
    <Theory>
    <InlineData("pullProfilesButton_Click", "profiles")>
    <InlineData("pullLogButton_Click", "log")>
    <InlineData("PullSettingsButton_Click", "settings")>
    Public Sub PullCopiesTheDatabaseIntoTheChosenFolder(handler As String, name As String)
        Dim target = NewFolder()
        Using program As New ProgramFolder(), answers As New DialogAnswers(target)
            ' Each database's content is its own name, so a handler that pulls the wrong database
            ' fails the content check.
            IO.File.WriteAllText(Path.Combine(program.Storage, name & ".db"), name)

            Click(New SurfaceLab.Form1(), handler)

            ' Single requires exactly one pulled copy, whose name ends in a part the test does not
            ' fix.
            Assert.Equal(name, IO.File.ReadAllText(Directory.GetFiles(target, name & "_pulled_*.db").Single()))
            Assert.Equal({"Transfer completed."}, answers.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub PushProfilesReplacesTheInstrumentsProfiles()
        Dim profiles = Path.Combine(NewFolder(), "mine.db")
        IO.File.WriteAllText(profiles, "new profiles")
        Using program As New ProgramFolder(), answers As New DialogAnswers(profiles)
            Click(New SurfaceLab.Form1(), "pushProfilesButton_Click")

            ' The local file is named mine.db, yet it must land on the instrument as profiles.db
            ' in storage.
            Assert.Equal("new profiles", IO.File.ReadAllText(Path.Combine(program.Storage, "profiles.db")))
            Assert.Equal({"Transfer completed"}, answers.Messages)
        End Using
    End Sub

    ' A pull is given the folder, a push the database, to transfer.
    <Theory>
    <InlineData("PullSettingsButton_Click")>
    <InlineData("PushSettingsButton_Click")>
    <InlineData("pushProfilesButton_Click")>
    Public Sub TransferWithoutInstrumentReportsTheFailure(handler As String)
        Dim target = NewFolder()
        Dim local = Path.Combine(target, "mine.db")
        IO.File.WriteAllText(local, "mine")
        Using program As New ProgramFolder(connected:=False), answers As New DialogAnswers(If(handler.StartsWith("Pull"), target, local))
            Click(New SurfaceLab.Form1(), handler)

            ' The folder must still hold only mine.db: nothing was pulled into it, and the file
            ' given to a push was neither moved nor renamed.
            Assert.Equal({local}, Directory.GetFiles(target))
            Assert.Equal({"Transfer failed, please make sure Surface Analyst is plugged in and turned on."}, answers.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub PushSettingsGoesIntoTheAppsFilesFolder()
        Dim settings = Path.Combine(NewFolder(), "settings.db")
        IO.File.WriteAllText(settings, "new settings")
        Using program As New ProgramFolder(), answers As New DialogAnswers(settings)
            Click(New SurfaceLab.Form1(), "PushSettingsButton_Click")

            ' Settings go to the app's files folder under data/data, not to the storage folder
            ' that profiles use.
            Assert.Equal("new settings", IO.File.ReadAllText(Path.Combine(program.Device, "data", "data", "BELVILOR.SurfaceAnalyst", "files", "settings.db")))
        End Using
    End Sub

    ' The time keeps digits and '.' only; the time zone keeps letters, digits and / _ + -.
    <Fact>
    Public Sub TimeAndTimeZoneReachTheInstrumentFiltered()
        ' Two replies in turn: the first is read by the time handler's input box, the second by
        ' the time zone handler's.
        Using program As New ProgramFolder(), answers As New DialogAnswers("2026-12-15 10.30", "Europe/Paris; reboot")
            Dim form As New SurfaceLab.Form1()
            Click(form, "ChangeTimeButton_Click")
            Click(form, "ChangeTimezoneButton_Click")

            Dim log = program.ShellLog()
            ' The date's dashes and the space are dropped, so its digits run together in front of
            ' .30; the newline proves nothing follows on that command line.
            Assert.Contains("su 0 date -s 2026121510.30" & Environment.NewLine, log)
            ' The semicolon and space are dropped, so the appended reboot joins the zone name
            ' instead of running as a command of its own.
            Assert.Contains("setprop persist.sys.timezone Europe/Parisreboot; stop; sleep 5; start", log)
        End Using
    End Sub
End Class
