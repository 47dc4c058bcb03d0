Imports System.Data.SQLite
Imports System.Web.Script.Serialization
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The package is saved in the application's startup folder, and writing there is what can need
    ''' administrator rights. installSoftware is raised before DownloadFile is called.
    ''' downloadBetaButton_Click calls the same routine without raising any install flag.
    ''' </summary>
    Private Sub downloadUpdateButton_Click(sender As Object, e As EventArgs) Handles downloadUpdateButton.Click
        MsgBox("Updating the Surface Analyst may require Administrator permissions, please use 'Run as Administrator' if updating the Surface Analyst does not work.")
        Dim savePath As String = Application.StartupPath & "\SurfaceAnalyst.apk"
        installSoftware = True
        DownloadFile("http://downloads.example/SurfaceAnalyst.apk", savePath)
    End Sub

    ''' <summary>
    ''' Runs adb pull to copy the device's log database into a folder the user picks, then reports
    ''' the result from adb's exit code. PullSettingsButton_Click follows the same steps for the
    ''' settings database.
    ''' </summary>
    Private Sub pullLogButton_Click(sender As Object, e As EventArgs) Handles pullLogButton.Click
        Dim transferStartInfo As New ProcessStartInfo
        transferStartInfo.FileName = Application.StartupPath & "\adb\adb.exe"
        Dim transferTo As String = ""
        Dim dialog As New FolderBrowserDialog
        dialog.RootFolder = Environment.SpecialFolder.Desktop
        dialog.SelectedPath = "C:\"
        dialog.Description = "Select Application Configeration Files Path"
        If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            transferTo = dialog.SelectedPath
        Else
            Console.WriteLine("cancelled")
            Exit Sub
        End If
        Console.WriteLine(transferTo)

        Dim oldtransferTo As String = """" & Application.StartupPath & "\log_" & Date.Now.ToString.Replace(":", "_").Replace("/", "_") & "\log_pulled_" & Date.Now.ToString.Replace(":", "_").Replace("/", "_") & ".db"""
        Console.WriteLine("oldtransferTo " & oldtransferTo)
        ' The whole path is wrapped in double quotes so that a folder or timestamp containing
        ' spaces reaches adb as one argument. Date.Now.ToString gives the current culture's date
        ' text, and each ':' and '/' in it becomes '_' because Windows file names cannot hold
        ' them; other characters such as spaces stay.
        transferTo = """" & transferTo & "\log_pulled_" & Date.Now.ToString.Replace(":", "_").Replace("/", "_") & ".db"""
        Console.WriteLine(transferTo)
        transferStartInfo.Arguments = "pull storage/sdcard0/log.db " & transferTo
        Console.WriteLine(transferStartInfo.Arguments)
        transferStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        ' The UI thread polls once a second until adb exits, so the form does not respond during
        ' the transfer. ExitCode can only be read after the process has exited.
        Dim transferProcess = Process.Start(transferStartInfo)
        While Not transferProcess.HasExited
            System.Threading.Thread.Sleep(1000)
        End While

        Console.WriteLine()
        Console.WriteLine("Process exit code: {0}", transferProcess.ExitCode)
        ' adb returns 0 on success. Any other code, for example when no device is attached, shows
        ' the failure message.
        If transferProcess.ExitCode = 0 Then
            MsgBox("Transfer completed.")
        Else
            MsgBox("Transfer failed, please make sure Surface Analyst is plugged in and turned on.")
        End If
    End Sub

    ''' <summary>
    ''' Exports table1 of a chosen SQLite log to a CSV file beside it: Path.ChangeExtension turns
    ''' C:\logs\a.db into C:\logs\a.csv. The row count is read first so the progress bar has a
    ''' maximum, then the rows are fetched one at a time.
    ''' </summary>
    Private Sub convertLogExcelButton_Click(sender As Object, e As EventArgs) Handles convertLogExcelButton.Click
        Dim logDB As String

        Dim OpenFileDialog1 As New OpenFileDialog()
        OpenFileDialog1.Title = "Open File Dialog"
        OpenFileDialog1.Filter = "Database files (*.db)|*.db"
        OpenFileDialog1.RestoreDirectory = True
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            logDB = OpenFileDialog1.FileName
        Else
            Exit Sub
        End If

        Dim logConvertStartInfo As New ProcessStartInfo
        logConvertStartInfo.FileName = Application.StartupPath & "\sqlite_export_windows\sqlite_export_cmd.exe"

        Dim logCSV As String = Path.ChangeExtension(logDB, ".csv")

        Dim connection As New System.Data.SQLite.SQLiteConnection
        connection.ConnectionString = "Data Source=" & logDB & ";"

        ' SQLite reads the file only at the first query, so a file it cannot read fails at the count.
        Dim linecount As Integer
        Try
            connection.Open()
            Using command = connection.CreateCommand
                ' A missing table1 also fails here and lands in the Catch, before any CSV file is
                ' created.
                command.CommandText = "SELECT COUNT(*) FROM table1"
                linecount = Convert.ToInt32(command.ExecuteScalar())
            End Using
        Catch ex As Exception
            connection.Close()
            MsgBox("Can't read the log database: " & ex.Message)
            Return
        End Try

        Progress.Show()
        Dim writer As IO.StreamWriter
        ' False means overwrite, so an existing CSV with the same name is replaced rather than
        ' appended to.
        writer = My.Computer.FileSystem.OpenTextFileWriter(logCSV, False)

        writer.WriteLine("username, timestamp, action")

        Dim logCommand = connection.CreateCommand

        Progress.ProgressBar1.Minimum = 0
        ' With zero rows, Maximum stays 0, the loop body never runs, and the file holds only the
        ' header line.
        Progress.ProgressBar1.Maximum = linecount
        Try
            For y As Integer = 0 To linecount - 1
                Progress.Label1.Text = "Converting log entry " & (y + 1) & " of " & linecount
                Progress.Label1.Refresh()
                ' y runs from 0 to linecount - 1, so Value always stays inside Minimum..Maximum.
                ' With 10 rows the bar ends at 9 of 10.
                Progress.ProgressBar1.Value = y
                ' Each pass fetches exactly one row by position, so the reader loop below runs
                ' once per pass.
                logCommand.CommandText = "SELECT * FROM table1 LIMIT 1 OFFSET " & y
                Dim reader = logCommand.ExecuteReader()
                While reader.Read()

                    ' Values are joined as read. The columns username, timestamp and action must
                    ' exist in table1, or the indexer throws and the exception leaves the method
                    ' after the Finally has run.
                    writer.WriteLine(reader("username") & "," & reader("timestamp") & "," & reader("action"))
                    ' DoEvents lets the progress form repaint, because the export runs on the UI
                    ' thread.
                    Application.DoEvents()

                End While

                reader.Close()
            Next
        Finally
            ' The Finally runs on success and on failure alike, so the writer and the database are
            ' released and the progress form is hidden even when a read throws.
            logCommand.Dispose()
            connection.Close()
            writer.Close()
            Progress.Hide()
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same flow as pullLogButton_Click, but pulls settings.db and names the copy with
    ''' a settings_pulled_ prefix.
    ''' </summary>
    Private Sub PullSettingsButton_Click(sender As Object, e As EventArgs) Handles PullSettingsButton.Click
        Dim transferStartInfo As New ProcessStartInfo
        transferStartInfo.FileName = Application.StartupPath & "\adb\adb.exe"
        Dim transferTo As String = ""
        Dim dialog As New FolderBrowserDialog
        dialog.RootFolder = Environment.SpecialFolder.Desktop
        dialog.SelectedPath = "C:\"
        dialog.Description = "Select Application Configeration Files Path"
        If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            transferTo = dialog.SelectedPath
        Else
            Console.WriteLine("cancelled")
            Exit Sub
        End If
        Console.WriteLine(transferTo)

        Dim oldtransferTo As String = """" & Application.StartupPath & "\settings_" & Date.Now.ToString.Replace(":", "_").Replace("/", "_") & "\settings_pulled_" & Date.Now.ToString.Replace(":", "_").Replace("/", "_") & ".db"""
        Console.WriteLine("oldtransferTo " & oldtransferTo)
        transferTo = """" & transferTo & "\settings_pulled_" & Date.Now.ToString.Replace(":", "_").Replace("/", "_") & ".db"""
        Console.WriteLine(transferTo)
        transferStartInfo.Arguments = "pull storage/sdcard0/settings.db " & transferTo
        Console.WriteLine(transferStartInfo.Arguments)
        transferStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Dim transferProcess = Process.Start(transferStartInfo)
        While Not transferProcess.HasExited
            System.Threading.Thread.Sleep(1000)
        End While

        Console.WriteLine()
        Console.WriteLine("Process exit code: {0}", transferProcess.ExitCode)
        If transferProcess.ExitCode = 0 Then
            MsgBox("Transfer completed.")
        Else
            MsgBox("Transfer failed, please make sure Surface Analyst is plugged in and turned on.")
        End If
    End Sub

    ''' <summary>
    ''' Sends a chosen .db file to the device as the app's settings.db in its private files folder,
    ''' replacing the one already there. The quoted local path keeps any spaces intact.
    ''' </summary>
    Private Sub PushSettingsButton_Click(sender As Object, e As EventArgs) Handles PushSettingsButton.Click
        Dim transferFrom As String

        Dim OpenFileDialog1 As New OpenFileDialog()
        OpenFileDialog1.Title = "Open File Dialog"
        OpenFileDialog1.Filter = "Settings files (*.db)|*.db"
        OpenFileDialog1.RestoreDirectory = True
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            transferFrom = OpenFileDialog1.FileName
        Else
            Exit Sub
        End If

        transferFrom = """" & transferFrom & """"

        Dim transferStartInfo As New ProcessStartInfo
        transferStartInfo.FileName = Application.StartupPath & "\adb\adb.exe"

        transferStartInfo.Arguments = "push " & transferFrom & " /data/data/BELVILOR.SurfaceAnalyst/files/settings.db"
        transferStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Dim transferProcess = Process.Start(transferStartInfo)
        While Not transferProcess.HasExited
            System.Threading.Thread.Sleep(1000)
        End While
        If transferProcess.ExitCode = 0 Then
            MsgBox("Transfer completed")
        Else
            MsgBox("Transfer failed, please make sure Surface Analyst is plugged in and turned on.")
        End If
    End Sub


    ''' <summary>
    ''' Sets the device clock through a root shell, in the form the prompt asks for.
    ''' </summary>
    Private Sub ChangeTimeButton_Click(sender As Object, e As EventArgs) Handles ChangeTimeButton.Click
        Dim setTime As String
        setTime = InputBox("Enter desired Date-time using format 'YYYYMMDD.HHmmss'")
        ' The regex keeps only digits and '.', so input 12345678.9x becomes 12345678.9 and no
        ' other character reaches the shell command line. A cancelled InputBox gives an empty
        ' string, and the command then runs as date -s with no value.
        setTime = System.Text.RegularExpressions.Regex.Replace(setTime, "[^0-9.]", "")

        Dim transferStartInfo As New ProcessStartInfo
        transferStartInfo.FileName = Application.StartupPath & "\adb\adb.exe"

        transferStartInfo.Arguments = "shell su 0 date -s " & setTime 'YYYYMMDD.HHmmss
        transferStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Dim transferProcess = Process.Start(transferStartInfo)
        While Not transferProcess.HasExited
            System.Threading.Thread.Sleep(1000)
        End While
    End Sub

    ''' <summary>
    ''' Sets the persistent timezone property as root, then stops and restarts the Android framework
    ''' so the change takes effect; this is the restart the prompt warns about.
    ''' </summary>
    Private Sub ChangeTimezoneButton_Click(sender As Object, e As EventArgs) Handles ChangeTimezoneButton.Click
        Dim setTimezone As String
        setTimezone = InputBox("Enter desired timezone e.g. 'Africa/Abidjan', see the list here: http://en.wikipedia.org/wiki/List_of_tz_database_time_zones , THIS WILL RESTART THE TOOL!")
        ' Only letters, digits and / _ + - survive the filter. Names such as Etc/GMT+5 pass whole,
        ' spaces are dropped, and no quote can end the single-quoted su -c script early.
        setTimezone = System.Text.RegularExpressions.Regex.Replace(setTimezone, "[^A-Za-z0-9/_+\-]", "")

        Dim transferStartInfo As New ProcessStartInfo
        transferStartInfo.FileName = Application.StartupPath & "\adb\adb.exe"

        ' The single quotes make the setprop, stop, sleep and start steps one argument to su -c,
        ' so all of them run in the root shell.
        transferStartInfo.Arguments = "shell su -c 'setprop persist.sys.timezone " & setTimezone & "; stop; sleep 5; start'"
        transferStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Dim transferProcess = Process.Start(transferStartInfo)
        While Not transferProcess.HasExited
            System.Threading.Thread.Sleep(1000)
        End While
    End Sub

    Private Sub convertButton_Click(sender As Object, e As EventArgs) Handles convertButton.Click
        Dim sourceDB As String

        Dim OpenFileDialog1 As New OpenFileDialog()
        OpenFileDialog1.Title = "Open File Dialog"
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "Database files (*.db)|*.db"
        OpenFileDialog1.RestoreDirectory = True
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sourceDB = OpenFileDialog1.FileName
        Else
            Exit Sub
        End If

        ' Unlike Form1_DragDrop, which calls convertDB on the UI thread, this handler starts
        ' convertDB on a new thread with the chosen path as its argument, so the form stays
        ' responsive.
        Dim conversionThread As New Threading.Thread(AddressOf convertDB)
        conversionThread.Start(sourceDB)
    End Sub

End Class
