''' <summary>
''' Runs the downloads server on a free loopback port for each test and makes it the default web
''' proxy, then clicks Form1's download, installer and help handlers and checks the saved files, the
''' installer log, the Notepad calls and the message texts. The server answers any .apk file name
''' with the file beside it, which Placeholder reads back for comparison. Downloads are waited for
''' with WaitForMessage, so the UI keeps pumping while they finish. Dispose kills the server.
''' </summary>
Public Class HelpAndDownloadTests
    Implements IDisposable
    Private ReadOnly server As Process

    ' The stand-in download server on 127.0.0.1, as the web proxy (http_proxy in the start script).
    Public Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ' Port 0 lets the system choose a free port; the probe is stopped to free it for the
        ' server.
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server = Process.Start(New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "downloads", "downloads.exe"), port) With {.UseShellExecute = False})
        ' Connects until the server accepts, for up to 10 seconds. The server also serves this
        ' probe connection: with no request line it answers 404, or reports that the client went
        ' away.
        Pump(Function()
                 Try
                     Using New Sockets.TcpClient("127.0.0.1", port)
                     End Using
                     Return True
                 Catch
                     Return False
                 End Try
             End Function, 10)
        ' Requests made through WebRequest now go through the server, which serves them by the
        ' last part of the URL path.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
        ' With this context, the handlers' asynchronous continuations are posted to the message
        ' loop that Pump runs.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub

    Private Shared Function Placeholder(name As String) As String
        Return IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "downloads", name))
    End Function

    ' Even after a pull of a small file has left the shared progress bar's maximum at 0.
    <Fact>
    Public Sub DownloadSoftwareSavesTheApkBesideTheProgram()
        Using program As New ProgramFolder(), answers As New DialogAnswers()
            SurfaceLab.My.Forms.Progress.ProgressBar1.Maximum = 0
            Click(SurfaceLab.My.Forms.Form1, "downloadSoftwareButton_Click")

            ' The download finishes after Click returns, so this pumps until its message box has
            ' been answered.
            answers.WaitForMessage("Download complete")
            Assert.Equal(Placeholder("SurfaceAnalyst.apk"), IO.File.ReadAllText(Path.Combine(program.Folder, "SurfaceAnalyst.apk")))
            Assert.Equal({"Download complete"}, answers.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadUpdateInstallsItOnTheInstrument()
        Using program As New ProgramFolder(), answers As New DialogAnswers()
            Click(SurfaceLab.My.Forms.Form1, "downloadUpdateButton_Click")

            answers.WaitForMessage("Update complete.")
            Assert.Equal(Placeholder("SurfaceAnalyst.apk"), IO.File.ReadAllText(Path.Combine(program.Device, "data", "app", "SurfaceAnalyst.apk")))
            ' The prompt that starts the install must be the second message box answered.
            Assert.Equal("Download complete, press OK to begin tool update", answers.Messages(1))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadUpdateWithoutNetworkInstallsNothing()
        ' Nothing listens on port 1, so every download through this proxy fails.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1")
        Using program As New ProgramFolder(), answers As New DialogAnswers()
            Click(SurfaceLab.My.Forms.Form1, "downloadUpdateButton_Click")

            answers.WaitForMessage("Download failed")
            ' Pumps two more seconds so that a late message or install would still be counted.
            Pump(Function() False, 2)
            Assert.Equal(2, answers.Messages.Count)
            Assert.False(Directory.Exists(Path.Combine(program.Device, "data", "app")))
        End Using
    End Sub

    ' The beta needs the password; a wrong one does nothing.
    <Fact>
    Public Sub DownloadBetaOnlyWithThePassword()
        ' The first click reads the first reply and the second click the second; only the second
        ' is accepted.
        Using program As New ProgramFolder(), answers As New DialogAnswers("guess", "sasv")
            Click(SurfaceLab.My.Forms.Form1, "downloadBetaButton_Click")
            ' Gives a download started by the wrong reply two seconds to show up, before asserting
            ' that none did.
            Pump(Function() False, 2)
            Assert.Empty(answers.Messages)
            Assert.False(IO.File.Exists(Path.Combine(program.Folder, "SurfaceAnalystBeta.apk")))

            Click(SurfaceLab.My.Forms.Form1, "downloadBetaButton_Click")

            answers.WaitForMessage("Download complete")
            Assert.Equal(Placeholder("SurfaceAnalystBeta.apk"), IO.File.ReadAllText(Path.Combine(program.Folder, "SurfaceAnalystBeta.apk")))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadBetaAndInstallIt()
        Using program As New ProgramFolder(), answers As New DialogAnswers("sasv")
            Click(SurfaceLab.My.Forms.Form1, "downloadInstallBetaButton_Click")

            answers.WaitForMessage("Update complete.")
            Assert.Equal(Placeholder("SurfaceAnalystBeta.apk"), IO.File.ReadAllText(Path.Combine(program.Device, "data", "app", "SurfaceAnalystBeta.apk")))
        End Using
    End Sub

    ' What the installer stand-in noted of its run, once it has run.
    Private Shared Function InstallerRun(program As ProgramFolder) As String
        Dim log = Path.Combine(program.Folder, "advanced mode install", "installer.log")
        ' The installer appends its line and a newline, so the ending line feed means the write is
        ' complete.
        Pump(Function() IO.File.Exists(log) AndAlso IO.File.ReadAllText(log).EndsWith(vbLf), 10)
        ' Trim drops that newline, so the run with no arguments ends at "arguments:".
        Return IO.File.ReadAllText(log).Trim()
    End Function

    <Fact>
    Public Sub InstallDriverStartsTheDriverInstaller()
        Using program As New ProgramFolder(), answers As New DialogAnswers()
            Click(New SurfaceLab.Form1(), "InstallDriverToolStripMenuItem_Click")

            Assert.Equal("AdbDriverInstaller.exe ran with arguments: shell am start -n BELVILOR.SurfaceAnalyst/BELVILOR.SurfaceAnalyst.main", InstallerRun(program))
            Assert.StartsWith("Driver installer will now launch", answers.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub InstallDbViewerStartsItsSetup()
        Using program As New ProgramFolder(), answers As New DialogAnswers()
            Click(New SurfaceLab.Form1(), "InstalldbViewerToolStripMenuItem_Click")

            Assert.Equal("SQLiteExpertPersSetup.exe ran with arguments:", InstallerRun(program))
        End Using
    End Sub

    ' Notepad.Exe gets each help text that ships with the program.
    <Fact>
    Public Sub HelpOpensTheHelpTextsInNotepad()
        ' The script is named with this exact casing, because file names on PATH are matched
        ' case-sensitively here.
        Using notepad As New ProgramOnPath("Notepad.Exe")
            Dim form As New SurfaceLab.Form1()
            Click(form, "BasicModeToolStripMenuItem_Click")
            ' Waits for the first call before the second click, so the recorded lines come in
            ' click order.
            notepad.Calls(1)
            Click(form, "AdvancedModeToolStripMenuItem_Click")

            Dim texts = notepad.Calls(2)
            Assert.Equal({"README SurfaceAnalystManager.txt", "README SurfaceAnalystManager Advanced.txt"}, texts)
            ' Each recorded argument names a help text found in the test's output folder.
            Assert.All(texts, Sub(text) Assert.True(IO.File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, text))))
        End Using
    End Sub

    <Fact>
    Public Sub MoreHelpGivesThePhoneNumber()
        Using answers As New DialogAnswers()
            Click(New SurfaceLab.Form1(), "MoreHelpToolStripMenuItem_Click")

            ' The one message box must show the contact number.
            Assert.Contains("555-010-0199", answers.Messages.Single())
        End Using
    End Sub
End Class
