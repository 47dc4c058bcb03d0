Imports System.Data.SQLite
Imports System.Net
Imports System.ComponentModel
Imports System
Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Drives a connected Android device through the adb executable bundled in the application
    ''' folder. The form lists and pulls result databases, pulls and pushes a profiles database,
    ''' installs and launches an app package, and converts a local database to XLS or HTML with a
    ''' bundled export tool. Each action builds a ProcessStartInfo, starts a child process and polls
    ''' once a second until it exits, so the calling handler blocks until the work is done. Installs
    ''' go through UpdateSA, which is called either with a chosen update file or by
    ''' DownloadDataCallback after an asynchronous WebClient download. The installSoftware and
    ''' installBetaSoftware flags tell that callback whether to install after downloading.
    ''' </summary>
    Private adbstart As Boolean = False
    Private installSoftware As Boolean = False
    Private installBetaSoftware As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so WC_DownloadProgressChanged can bind through Handles. The same client
    ''' serves every download, so DownloadFile detaches and reattaches its completion handler before
    ''' each one.
    ''' </summary>
    Private WithEvents WC As New System.Net.WebClient
    Private resultimage2, subtractimage2, subtractanalysis2, resultanalysis2, dropimage2, substrateimage2, idimage2 As Image
    Dim foundResultsDb As Boolean = False
    Dim foundMultiDbs As Boolean = False
    Dim cancelledPull As Boolean = False
    Private params As paramthread
    Private paramsmulti As paramthreadmulti

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents AdvancedModeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MoreHelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InstalldbViewerToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ViewerToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' InitializeComponent creates the controls that the Handles clauses bind to, so it must run
    ''' before any button can raise an event.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'pull sqlite data
    Private Sub PullDataButton_Click(sender As Object, e As EventArgs) Handles PullDataButton.Click


        ' Create new ProcessStartInfo from command line
        Dim listResultsStartInfo As New ProcessStartInfo

        ' Set the FileName property
        listResultsStartInfo.FileName = Application.StartupPath & "\adb\adb.exe"

        'build list of results.db files
        listResultsStartInfo.Arguments = "shell ls storage/sdcard0/results*.db"

        ' Redirect output
        listResultsStartInfo.RedirectStandardOutput = True
        listResultsStartInfo.UseShellExecute = False

        ' Hide command window
        listResultsStartInfo.WindowStyle = ProcessWindowStyle.Hidden

        ' Start the process
        Dim buildLists As Process = Process.Start(listResultsStartInfo)
        ' Holds file names relative to storage/sdcard0, so the same value can be appended to the
        ' device path and to the local export folder.
        Dim resultsdblist As New List(Of String)
        Using myRead As System.IO.StreamReader = buildLists.StandardOutput
            Dim line As String
            While Not myRead.EndOfStream
                line = myRead.ReadLine
                ' Keeps only lines naming result files and drops blank lines.
                If line.Contains("results") Then

                    ' For example, the line "storage/sdcard0/results_2.db" becomes "results_2.db".
                    resultsdblist.Add(line.Replace("storage/sdcard0/", ""))

                End If
            End While
        End Using

        For Each FileName As String In resultsdblist
            Console.WriteLine("got: " & FileName)
        Next
        ' Standard output has already been read to the end at this point. Reading it before
        ' waiting matters because a child that fills an unread redirected pipe can block and never
        ' exit.
        While Not buildLists.HasExited
            System.Threading.Thread.Sleep(1000)
        End While

        ' With an empty list the method stops before any export folder is named or the user is
        ' prompted.
        If resultsdblist.Count = 0 Then
            MsgBox("No databases found.")
            Return
        End If

        'build out folder
        Dim folderPath As String
        ' The folder name comes from the current time in the current culture's format, with ':'
        ' and '/' replaced by '_' so that it forms a legal Windows path segment.
        folderPath = Application.StartupPath & "\export_" & DateTime.Now.ToString().Replace(":", "_").Replace("/", "_") & "\"
        MsgBox("This will take awhile, please wait until complete message appears before disconnecting or trying to open the database, press OK to start transfer." & vbCrLf & "Output directory:" & vbCrLf & folderPath)

        'transfer each results database
        For Each _FileName As String In resultsdblist
            Console.WriteLine("getting: " & _FileName)
            Dim pullresultsStartInfo As New ProcessStartInfo
            pullresultsStartInfo.FileName = Application.StartupPath & "\adb\adb.exe"
            ' The local destination is quoted because the startup path may contain spaces. The
            ' device path on the next line is not quoted, so it depends on the names from ls
            ' having no spaces.
            Dim pulldest As String = """" & folderPath + _FileName & """"
            pullresultsStartInfo.Arguments = "pull storage/sdcard0/" + _FileName + " " + pulldest
            pullresultsStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            Dim pullresultsProcess As Process = Process.Start(pullresultsStartInfo)
            ' Each pull finishes before the next one starts, so the files transfer one at a time
            ' in the order ls listed them.
            While Not pullresultsProcess.HasExited
                System.Threading.Thread.Sleep(1000)
            End While
        Next

        MsgBox("Data transfer completed")

    End Sub

    Private Shared processOutput As System.Text.StringBuilder = Nothing
    Private Sub UpdateSA(strfilename As String)

        ' adb reads its host key pair from the .android folder under the user profile. Copying the
        ' bundled pair there, overwriting any existing one, means the device is always offered
        ' that same key.
        Dim ADBKeyPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\.android"

        If Directory.Exists(ADBKeyPath) Then
            Console.WriteLine("That path exists already.")
        Else
            ' Try to create the directory.
            Dim di As DirectoryInfo = Directory.CreateDirectory(ADBKeyPath)
            Console.WriteLine("The directory was created successfully at {0}.", Directory.GetCreationTime(ADBKeyPath))
        End If

        'copy adb key
        File.Copy(Application.StartupPath & "\adb\adbkey", System.Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\.android\adbkey", True)
        File.Copy(Application.StartupPath & "\adb\adbkey.pub", System.Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\.android\adbkey.pub", True)

        'begin update
        strfilename = """" & strfilename & """"
        ' The path is already wrapped in quotes, so spaces in the temp or startup path survive on
        ' the command line.
        Dim installStartInfo As New ProcessStartInfo
        installStartInfo.FileName = Application.StartupPath & "\adb\adb.exe"
        ' adb's -r flag reinstalls over an existing copy of the app instead of failing because it
        ' is already present.
        installStartInfo.Arguments = "install -r " & strfilename
        installStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Dim installProcess As Process = Process.Start(installStartInfo)
        Dim installSucceeded As Boolean = False

        Try
            'start authorization popup, hopefully
            My.Forms.Form2.Show()
            Application.DoEvents()

            Dim loopCounter As Integer = 0

            ' Each pass waits up to one second through WaitForExit(1000), so loopCounter roughly
            ' counts seconds. It also sets Form2's progress bar, which reaches 61 before the
            ' timeout check fires, so the bar's Maximum must be at least 61 or the assignment
            ' throws.
            Do

                'exit if user closes dialog
                If My.Forms.Form2.Visible = False Then
                    installProcess.Close()
                    Exit Sub
                End If

                'increment loop counter
                loopCounter = loopCounter + 1

                'update progress bar
                My.Forms.Form2.UpdateProgressBar.Value = loopCounter
                Application.DoEvents()

                System.Console.WriteLine("numberOfSecondsLoops " & loopCounter)

                If Not installProcess.HasExited Then
                    installProcess.Refresh()
                    Console.WriteLine()

                    Console.WriteLine("{0} -", installProcess.ToString)
                    Console.WriteLine("-------------------------------------")

                    If installProcess.Responding Then
                        Console.WriteLine("Status = Running")
                    Else
                        Console.WriteLine("Status = Not Responding")
                    End If
                End If

                'timeout after 60 countes
                If loopCounter > 60 Then
                    Console.WriteLine("Device authorization timeout. Please make sure the Surface Analyst is plugged into the PC.")
                    MsgBox("Device authorization timeout. Please make sure the Surface Analyst is plugged into the PC.")
                    installProcess.Close()
                    My.Forms.Form2.Hide()
                    Exit Sub
                End If

            Loop Until (installProcess.WaitForExit(1000))

            Console.WriteLine()
            Console.WriteLine("Process exit code: {0}", installProcess.ExitCode)

            'if process returns '1' then it was accepted
            If installProcess.ExitCode = 1 Then

                Console.WriteLine("restarting install, since user selected trust")
                ' The second run has no cancel or timeout check; it waits as long as adb runs.
                ' Reassigning installProcess makes the Finally block close this second process.
                installProcess = Process.Start(installStartInfo)

                'wait for process exit
                Do
                    If Not installProcess.HasExited Then
                        installProcess.Refresh()
                        Console.WriteLine()

                        Console.WriteLine("{0} -", installProcess.ToString)
                        Console.WriteLine("-------------------------------------")

                        If installProcess.Responding Then
                            Console.WriteLine("Status = Running")
                        Else
                            Console.WriteLine("Status = Not Responding")
                        End If
                    End If
                Loop Until (installProcess.WaitForExit(1000))

                If installProcess.ExitCode = 0 Then
                    installSucceeded = True
                Else
                    MsgBox("Error exit code [" & installProcess.ExitCode & "] please write down the error code and contact BELVILOR")
                End If

            ElseIf installProcess.ExitCode = 0 Then
                'success
                Console.WriteLine("Success")
                installSucceeded = True
            Else
                Console.WriteLine("Exit code not 0 or 1, probably hit 'cancel' button thus blacklisting device")
                MsgBox("Error exit code [" & installProcess.ExitCode & "] please write down the error code and contact BELVILOR")
                installProcess.Close()
                My.Forms.Form2.Hide()
                Exit Sub
            End If
        Finally
            ' The Finally block also runs on the Exit Sub paths inside the Try, so the process is
            ' closed on cancel, timeout and error exits as well.
            If Not installProcess Is Nothing Then
                installProcess.Close()
            End If
        End Try

        My.Forms.Form2.Hide()

        'launch result
        Dim launchStartInfo As New ProcessStartInfo
        launchStartInfo.FileName = Application.StartupPath & "\adb\adb.exe"
        launchStartInfo.Arguments = "shell am start -n BELVILOR.SurfaceAnalyst/BELVILOR.SurfaceAnalyst.main"
        launchStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Process.Start(launchStartInfo)
        If installSucceeded = True Then

            Application.DoEvents()

            MsgBox("Update complete.", MsgBoxStyle.OkOnly, "Software Update")
        End If

    End Sub

    Private Sub UpdateSAButton_Click(sender As Object, e As EventArgs) Handles UpdateSAButton.Click

        'get file to be transferred
        Dim fDialog As OpenFileDialog = New OpenFileDialog()
        fDialog.Title = "Open File Dialog"
        fDialog.Filter = "Application (*.sa_update)|*.sa_update"
        fDialog.RestoreDirectory = True
        Dim filename As String
        ' Cancelling the dialog leaves before any file is copied or adb is run.
        If (fDialog.ShowDialog() = DialogResult.OK) Then
            filename = fDialog.FileName
        Else
            Exit Sub
        End If

        ' The chosen .sa_update file is copied to a fixed temp name with an .apk extension,
        ' overwriting any earlier copy, and that copy is what gets installed.
        File.Copy(filename, Path.GetTempPath & "\temp.apk", True)

        UpdateSA(Path.GetTempPath & "\temp.apk")

    End Sub

    ''' <summary>
    ''' Writes an .xls file beside the source with the same base name; for example, C:\data\r1.db
    ''' becomes C:\data\r1.xls. Only table1 is exported, and any existing output file is handed to
    ''' the tool under the same name.
    ''' </summary>
    Private Sub ConvertXLSButton_Click(sender As Object, e As EventArgs)

        'get file to be transferred
        Dim fDialog As OpenFileDialog = New OpenFileDialog()
        fDialog.Title = "Open File Dialog"
        fDialog.Filter = "Database files (*.db)|*.db"
        fDialog.RestoreDirectory = True

        Dim filename As String
        If (fDialog.ShowDialog() = DialogResult.OK) Then
            filename = fDialog.FileName
        Else
            Exit Sub
        End If

        Dim commandProcess As New ProcessStartInfo
        commandProcess.FileName = Application.StartupPath & "\sqlite_export_windows\sqlite_export_cmd.exe"

        Dim outputfile As String = Path.ChangeExtension(filename, ".xls")
        filename = """" & filename & """"
        outputfile = """" & outputfile & """"
        commandProcess.Arguments = "-database " & filename & " -output " & outputfile & " -table table1"

        commandProcess.WindowStyle = ProcessWindowStyle.Hidden
        Dim proc As Process = Process.Start(commandProcess)
        While Not proc.HasExited
            Thread.Sleep(1000)
        End While
        MsgBox("XLS convert completed")

    End Sub


    ''' <summary>
    ''' Same flow as the XLS conversion, with the .html extension. For example, C:\data\r1.db
    ''' becomes C:\data\r1.html, again exporting only table1.
    ''' </summary>
    Private Sub ConvertHTMLButton_Click(sender As Object, e As EventArgs)

        'get file to be transferred
        Dim fDialog As OpenFileDialog = New OpenFileDialog()
        fDialog.Title = "Open File Dialog"
        fDialog.Filter = "Database files (*.db)|*.db"
        fDialog.RestoreDirectory = True

        Dim filename As String
        If (fDialog.ShowDialog() = DialogResult.OK) Then
            filename = fDialog.FileName
        Else
            Exit Sub
        End If

        Dim commandProcess As New ProcessStartInfo
        commandProcess.FileName = Application.StartupPath & "\sqlite_export_windows\sqlite_export_cmd.exe"

        Dim outputfile As String = Path.ChangeExtension(filename, ".html")
        filename = """" & filename & """"
        outputfile = """" & outputfile & """"
        commandProcess.Arguments = "-database " & filename & " -output " & outputfile & " -table table1"

        commandProcess.WindowStyle = ProcessWindowStyle.Hidden
        Dim proc As Process = Process.Start(commandProcess)
        While Not proc.HasExited
            Thread.Sleep(1000)
        End While
        MsgBox("HTML convert completed")

    End Sub


    'original method for preview image
    Private Function BlobToImage(ByVal pData As Byte()) As Object
        ' create stream for image byte array
        Dim ms As New MemoryStream
        ' write blob data to stream
        ms.Write(pData, 0, pData.Length)
        ' code the stream into GDI bitmap, which reads from the stream for as long as it lives
        Dim bm As New Bitmap(ms, False)
        ' return the bitmap to calling procedure or form
        Return bm
    End Function

    Private Sub pullProfilesButton_Click(sender As Object, e As EventArgs) Handles pullProfilesButton.Click

        ' Create new ProcessStartInfo from command line
        Dim pullProfilesStartInfo As New ProcessStartInfo

        ' Set the FileName property
        pullProfilesStartInfo.FileName = Application.StartupPath & "\adb\adb.exe"

        'get folder path for pulled profiles
        Dim _folderName As String = ""
        ' Cancelling the folder dialog ends the handler before adb is started.
        Dim folderDlg As New FolderBrowserDialog
        folderDlg.RootFolder = Environment.SpecialFolder.Desktop
        folderDlg.SelectedPath = "C:\"
        folderDlg.Description = "Select Application Configeration Files Path"
        If (folderDlg.ShowDialog = DialogResult.OK) Then
            _folderName = folderDlg.SelectedPath
        Else
            Console.WriteLine("cancelled")
            Exit Sub
        End If
        Console.WriteLine(_folderName)


        ' This path under the startup folder is only written to the console; the next assignment
        ' replaces it with a path in the chosen folder.
        Dim transferTo As String = """" & Application.StartupPath & "\profiles_" & DateTime.Now.ToString().Replace(":", "_").Replace("/", "_") & "\profiles_pulled_" & DateTime.Now.ToString().Replace(":", "_").Replace("/", "_") & ".db" & """"

        Console.WriteLine("oldtransferTo " & transferTo)

        'transfer the profiles.db
        transferTo = """" & _folderName & "\profiles_pulled_" & DateTime.Now.ToString().Replace(":", "_").Replace("/", "_") & ".db" & """"
        Console.WriteLine(transferTo)
        pullProfilesStartInfo.Arguments = "pull storage/sdcard0/profiles.db " & transferTo
        Console.WriteLine(pullProfilesStartInfo.Arguments)

        ' Hide command window
        pullProfilesStartInfo.WindowStyle = ProcessWindowStyle.Hidden

        ' Start the process
        Dim pullProfilesProcess As Process = Process.Start(pullProfilesStartInfo)
        While Not pullProfilesProcess.HasExited
            System.Threading.Thread.Sleep(1000)
        End While

        Console.WriteLine()
        Console.WriteLine("Process exit code: {0}", pullProfilesProcess.ExitCode)

        ' adb's exit code is the only success signal. A nonzero code, such as no device being
        ' attached, gives the failure message.
        If pullProfilesProcess.ExitCode = 0 Then
            MsgBox("Transfer completed.")
        Else
            MsgBox("Transfer failed, please make sure Surface Analyst is plugged in and turned on.")
        End If

    End Sub

    Private Sub pushProfilesButton_Click(sender As Object, e As EventArgs) Handles pushProfilesButton.Click

        'get file to be transferred
        Dim fDialog As OpenFileDialog = New OpenFileDialog()
        fDialog.Title = "Open File Dialog"
        fDialog.Filter = "Database files (*.db)|*.db"
        fDialog.RestoreDirectory = True

        Dim filename As String
        If (fDialog.ShowDialog() = DialogResult.OK) Then
            filename = fDialog.FileName
        Else
            Exit Sub
        End If

        ' The local path is quoted for spaces. The device target is always
        ' storage/sdcard0/profiles.db, so the push replaces the device's profile file whatever the
        ' local file is named.
        filename = """" & filename & """"

        'carry on
        Dim pushStartInfo As New ProcessStartInfo
        pushStartInfo.FileName = Application.StartupPath & "\adb\adb.exe"
        pushStartInfo.Arguments = "push " & filename & " storage/sdcard0/profiles.db"
        pushStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Dim pushProcess As Process = Process.Start(pushStartInfo)
        While Not pushProcess.HasExited
            System.Threading.Thread.Sleep(1000)
        End While
        If pushProcess.ExitCode = 0 Then
            MsgBox("Transfer completed")
        Else
            MsgBox("Transfer failed, please make sure Surface Analyst is plugged in and turned on.")
        End If

    End Sub

    Private Sub downloadSoftwareButton_Click(sender As Object, e As EventArgs) Handles downloadSoftwareButton.Click

        ' The download overwrites any earlier package of the same name in the startup folder.
        ' DownloadDataCallback later looks for the file at this same fixed name when an install is
        ' requested.
        Dim filename As String = Application.StartupPath & "\SurfaceAnalyst.apk"

        DownloadFile("http://downloads.example/SurfaceAnalyst.apk", filename)

    End Sub

    ''' <summary>
    ''' Returns True as soon as the asynchronous download starts, not when it finishes. The outcome
    ''' is reported only through DownloadDataCallback, which also hides the progress window.
    ''' </summary>
    Public Function DownloadFile(ByVal _URL As String, _SaveAs As String) As Boolean
        Progress.Show()
        ' The progress window is shared with the pulls and conversions, which set their own maximum.
        Progress.ProgressBar1.Maximum = 100

        ' Removing before adding keeps exactly one subscription however many times this is called;
        ' removing a handler that was never attached does nothing.
        RemoveHandler WC.DownloadFileCompleted, AddressOf DownloadDataCallback
        AddHandler WC.DownloadFileCompleted, AddressOf DownloadDataCallback

        WC.DownloadFileAsync(New System.Uri(_URL), _SaveAs)

        Return True
    End Function

    Private Sub WC_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles WC.DownloadProgressChanged
        ' ProgressPercentage runs from 0 to 100, which matches the Maximum set in DownloadFile.
        Progress.ProgressBar1.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' Because the method is Shared, it reaches the form's flags and UpdateSA through the default
    ''' instance My.Forms.Form1.
    ''' </summary>
    Private Shared Sub DownloadDataCallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)

        Progress.Hide()
        ' On failure both flags are cleared, so a later plain download does not trigger an
        ' install.
        If e.Error IsNot Nothing Then
            My.Forms.Form1.installSoftware = False
            My.Forms.Form1.installBetaSoftware = False
            MsgBox("Download failed: " & e.Error.Message)
            Exit Sub
        End If
        ' When neither flag is set the file is only saved. Each install branch below clears its
        ' flag before calling UpdateSA, so a later download does not install again.
        If My.Forms.Form1.installSoftware = False And My.Forms.Form1.installBetaSoftware = False Then
            MsgBox("Download complete")
        End If

        If My.Forms.Form1.installSoftware = True Then
            MsgBox("Download complete, press OK to begin tool update")
            My.Forms.Form1.installSoftware = False
            Dim filePath As String
            filePath = Application.StartupPath & "\SurfaceAnalyst.apk"
            My.Forms.Form1.UpdateSA(filePath)
        End If

        ' The beta branch installs from its own fixed file name in the startup folder, so the
        ' download must have been saved under exactly that name.
        If My.Forms.Form1.installBetaSoftware = True Then
            MsgBox("Download complete, press OK to begin tool update")
            My.Forms.Form1.installBetaSoftware = False
            Dim filePath As String
            filePath = Application.StartupPath & "\SurfaceAnalystBeta.apk"
            My.Forms.Form1.UpdateSA(filePath)
        End If

    End Sub

End Class
