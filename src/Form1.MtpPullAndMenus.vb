Imports PortableDevices
Imports System.Threading
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Globalization
Imports SharpAdbClient


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Removes CRLF pairs and turns commas into semicolons, so a value cannot add rows or columns
    ''' to a comma-separated line. A lone LF is left in place.
    ''' </summary>
    Private Function ReplaceCRLFAndComma(ByVal instring As String) As String
        Return instring.Replace(vbCrLf, "").Replace(",", ";")
    End Function
    ''' <summary>
    ''' Flattens a stored field record into one line or several. The #FieldData# marker is stripped
    ''' and the rest is read as a flat JSON object of strings. Each present FieldN then contributes
    ''' its Name, the separator, its Data and a terminator, which is a comma, or a CRLF when withCR
    ''' is set.
    ''' </summary>
    Private Function BuildBatchStringFromFieldData(ByVal batchString As String,
                                                   ByVal separator As String,
                                                   ByVal withCR As Boolean,
                                                   ByVal withProductMeasurementNames As Boolean) As String
        batchString = batchString.Replace("#FieldData#", "")

        Dim jsonDict As Dictionary(Of String, String) = Json2Map(batchString)
        ' dummyCR ends each field entry: a comma by default, or CRLF when each field should sit on
        ' its own line.
        Dim dummyCR As String = ","
        If withCR Then dummyCR = vbCrLf

        Dim result As String = ""

        ' Missing names fall back to the fixed labels Product and Measurement, so the two leading
        ' columns are always filled.
        If withProductMeasurementNames Then
            If jsonDict.ContainsKey("BatchGroupData.Name") Then
                result += ReplaceCRLFAndComma(jsonDict.Item("BatchGroupData.Name")) + separator
            Else
                result += "Product" + separator
            End If

            If jsonDict.ContainsKey("BatchMeasureData.Name") Then
                result += ReplaceCRLFAndComma(jsonDict.Item("BatchMeasureData.Name")) + separator
            Else
                result += "Measurement" + separator
            End If
        End If

        ' FieldN.Name is read only when FieldN.Data exists, and it must then be present too, or
        ' Item throws KeyNotFoundException. When withCR is False, a missing field still adds two
        ' separators, which keeps later fields in fixed columns. Example: separator ';' with only
        ' Field2 (Name A, Data 1) gives ;;A;1,;;;;;;
        If jsonDict.ContainsKey("Field1.Data") Then
            result += ReplaceCRLFAndComma(jsonDict.Item("Field1.Name")) + separator + ReplaceCRLFAndComma(jsonDict.Item("Field1.Data")) + dummyCR
        ElseIf withCR = False Then
            result += separator + separator
        End If

        If jsonDict.ContainsKey("Field2.Data") Then
            result += ReplaceCRLFAndComma(jsonDict.Item("Field2.Name")) + separator + ReplaceCRLFAndComma(jsonDict.Item("Field2.Data")) + dummyCR
        ElseIf withCR = False Then
            result += separator + separator
        End If

        If jsonDict.ContainsKey("Field3.Data") Then
            result += ReplaceCRLFAndComma(jsonDict.Item("Field3.Name")) + separator + ReplaceCRLFAndComma(jsonDict.Item("Field3.Data")) + dummyCR
        ElseIf withCR = False Then
            result += separator + separator
        End If

        If jsonDict.ContainsKey("Field4.Data") Then
            result += ReplaceCRLFAndComma(jsonDict.Item("Field4.Name")) + separator + ReplaceCRLFAndComma(jsonDict.Item("Field4.Data")) + dummyCR
        ElseIf withCR = False Then
            result += separator + separator
        End If

        If jsonDict.ContainsKey("Field5.Data") Then
            result += ReplaceCRLFAndComma(jsonDict.Item("Field5.Name")) + separator + ReplaceCRLFAndComma(jsonDict.Item("Field5.Data")) + dummyCR
        ElseIf withCR = False Then
            result += separator + separator
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns Field1's data from the same record format, or an empty string when the record has no
    ''' Field1.Data or cannot be parsed.
    ''' </summary>
    Private Function GetField1Data(ByVal batchRefString As String) As String
        batchRefString = batchRefString.Replace("#FieldData#", "")

        Dim jsonDict As Dictionary(Of String, String) = Json2Map(batchRefString)

        Dim result As String = ""

        If jsonDict.ContainsKey("Field1.Data") Then
            result = jsonDict.Item("Field1.Data")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Turns a flat JSON object into a string dictionary. An empty string skips parsing. A parse
    ''' error, or Nothing (whose Length throws inside the Try), is logged and leaves the new empty
    ''' dictionary in place, so callers get an empty map instead of an exception.
    ''' </summary>
    Private Function Json2Map(ByVal jsonText As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)

        Try
            If jsonText.Length > 0 Then
                Dim serializer As New JavaScriptSerializer
                result = serializer.Deserialize(Of Dictionary(Of String, String))(jsonText)
            End If
        Catch
            Console.WriteLine("error parsing json")
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Accepts either a comma or a point as the decimal mark by turning commas into the invariant
    ''' '.', then parses independently of the current culture: 3,75 becomes 3.75.
    ''' </summary>
    Private Function Parse(s As String) As Decimal
        s = s.Replace(",", CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator)
        Return Decimal.Parse(s, NumberStyles.Any, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Converts each dropped file in turn by calling convertDB directly on the UI thread, so the
    ''' form waits until every conversion has finished.
    ''' </summary>
    Private Sub Form1_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragDrop
        Dim droppedFiles() As String = e.Data.GetData(DataFormats.FileDrop)



        For Each FilePath As String In droppedFiles

            convertDB(FilePath)

        Next


    End Sub

    Private Sub Form1_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragEnter
        ' Only a Copy effect lets the drop complete. Data without a file list gets None, so
        ' DragDrop is not raised for it.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub


    ''' <summary>
    ''' Searches every connected portable device for result databases through PullResultsFromObject
    ''' and reports when none were pulled. foundResultsDb is reset first so the previous pull's
    ''' outcome does not carry over. PullAndConvertButton_Click reads it, together with
    ''' foundMultiDbs, params and paramsmulti, once this handler returns.
    ''' </summary>
    Private Sub MTPPullButton_Click(sender As Object, e As EventArgs) Handles MTPPullButton.Click


        foundResultsDb = False

        Dim devices As New PortableDevices.PortableDeviceCollection
        Try
            ' A failing device enumeration is reported with the same message used for an empty
            ' search.
            devices.Refresh()
        Catch
            MsgBox("Can't find results database, please make sure there is at least one measurement result on the tool, disconnect and reconnect the tool to the PC.", vbOKOnly, "Error")
            Exit Sub
        End Try
        For Each device As PortableDevice In devices

            device.Connect()
            Console.WriteLine(device.FriendlyName)
            Dim folder As PortableDeviceFolder = device.GetContents
            Console.WriteLine(folder.Name)
            ' Only the root folder's children are passed on. PullResultsFromObject skips loose
            ' files and descends into folders.
            For Each item As PortableDeviceObject In folder.Files
                Console.WriteLine(item.Name)

                PullResultsFromObject(device, item)

            Next
            device.Disconnect()
        Next

        ' A user cancel sets cancelledPull, which suppresses this message and the exit; the flag
        ' is cleared here for the next pull. Otherwise, finding nothing closes the application.
        If foundResultsDb = False And cancelledPull = False Then
            MsgBox("Can't find results database, please make sure there is at least one measurement result on the tool, disconnect and reconnect the tool to the PC, and restart Surface Analyst Manager.", vbOKOnly, "Error")
            Application.Exit()
        ElseIf cancelledPull = True Then
            cancelledPull = False
        End If

    End Sub

    ''' <summary>
    ''' Starts the recursive walk: folders go to PullResultsFromFolder, and every other object is
    ''' skipped.
    ''' </summary>
    Sub PullResultsFromObject(device As PortableDevice, portableDeviceObject As PortableDeviceObject)

        If TypeOf portableDeviceObject Is PortableDeviceFolder Then

            PullResultsFromFolder(device, DirectCast(portableDeviceObject, PortableDeviceFolder))

        End If
    End Sub

    ''' <summary>
    ''' Handles one folder after first recursing into its subfolders. If the folder holds files
    ''' named results_*.db, they are all copied together on a worker thread. Only when there are
    ''' none is a file named results.db copied on its own. Each folder with databases asks for its
    ''' own output folder, and params or paramsmulti keep the values of the last one handled.
    ''' </summary>
    Sub PullResultsFromFolder(device As PortableDevice, folder As PortableDeviceFolder)

        Dim foundOldDB As Boolean = False

        For Each item As PortableDeviceObject In folder.Files
            If TypeOf item Is PortableDeviceFolder Then
                PullResultsFromFolder(device, DirectCast(item, PortableDeviceFolder))
            End If
            If TypeOf item Is PortableDeviceFile Then

                If DirectCast(item, PortableDeviceFile).filename.Equals("results.db") Then
                    Console.WriteLine("Found old results.db")
                    foundOldDB = True
                End If
            End If
        Next

        '#Full#results_639151736207350170#20#.db

        'create a list
        Dim fileList As List(Of PortableDeviceObject)
        Dim foundMultiDB As Boolean = False
        Dim totalSize As Long = 0

        fileList = New List(Of PortableDeviceObject)

        ' The sizes are summed so that progress can be measured against the whole batch.
        For Each item As PortableDeviceObject In folder.Files
            If TypeOf item Is PortableDeviceFile Then

                If DirectCast(item, PortableDeviceFile).filename.StartsWith("results_") And DirectCast(item, PortableDeviceFile).filename.EndsWith(".db") Then

                    Console.WriteLine("Found new results db: " & DirectCast(item, PortableDeviceFile).filename)
                    foundMultiDB = True
                    fileList.Add(item)
                    totalSize += DirectCast(item, PortableDeviceFile).size
                    Console.WriteLine("new totalSize: " & totalSize)
                End If

            End If
        Next
        If foundMultiDB = True Then

            foundResultsDb = True
            foundMultiDbs = True

            Dim totalSizeText As String = FormatBytes(CStr(totalSize))

            Progress.ProgressBar1.Value = 0
            Progress.ProgressBar1.Minimum = 0
            ' The bar counts in thousands of bytes: a 2500000-byte total gives a Maximum of 2500.
            Progress.ProgressBar1.Maximum = CInt(totalSize / 1000)

            ' Show the progress dialog.
            Progress.Show()

            Dim dirout As String
            ' ':' and '/' from the culture's date text are replaced because Windows paths cannot
            ' hold them there. The trailing backslash lets file names be appended directly.
            dirout = Application.StartupPath & "\export_" & DateTime.Now.ToString.Replace(":", "_").Replace("/", "_") & "\"
            Dim folderDialog As New FolderBrowserDialog
            folderDialog.ShowNewFolderButton = True
            folderDialog.Description = "Choose output location."

            If folderDialog.ShowDialog = DialogResult.OK Then
                dirout = folderDialog.SelectedPath & "\export_" & DateTime.Now.ToString.Replace(":", "_").Replace("/", "_") & "\"
                Progress.destinationLabel.Text = "Destination: " & dirout
            Else
                ' Cancelling clears the found flags and sets cancelledPull, so MTPPullButton_Click
                ' neither reports "nothing found" nor exits.
                foundResultsDb = False
                foundMultiDbs = False
                cancelledPull = True
                Progress.Hide()
                Exit Sub
            End If
            If System.IO.Directory.Exists(dirout) = False Then
                System.IO.Directory.CreateDirectory(dirout)
            End If

            ' paramsmulti is a form field, so PullAndConvertButton_Click can read dirout and items
            ' after the pull. The worker receives it as an untyped Object and reaches its members
            ' late-bound.
            paramsmulti.device = device
            paramsmulti.items = fileList
            paramsmulti.dirout = dirout
            Dim t As Thread = New System.Threading.Thread(AddressOf DoWorkMultipleFiles)
            t.Start(paramsmulti)

            Dim copiedBytes As Long = 0
            ' A transfer that fails leaves its file short, so the wait also ends with the worker.
            Dim workerDone As Boolean = False

            ' Progress is measured by summing the sizes of the files already written to dirout,
            ' polling on the UI thread with DoEvents so the form repaints. The loop ends when all
            ' bytes are present or when the worker has stopped.
            While totalSize > copiedBytes And Not workerDone
                ' Read before the sizes, so that a finished worker's files are measured whole.
                workerDone = Not t.IsAlive
                Dim byteSize As Long = 0
                For Each item As PortableDeviceObject In fileList
                    Dim fileToInspect As String = dirout & DirectCast(item, PortableDeviceFile).filename

                    Dim file As System.IO.FileInfo
                    file = New System.IO.FileInfo(fileToInspect)
                    If file.Exists Then
                        byteSize += file.Length
                    End If

                Next

                copiedBytes = byteSize
                ' Increment the progress bar.
                Progress.Label1.Text = "Copied " & FormatBytes(CStr(copiedBytes)) & " of " & totalSizeText

                ' Setting Value outside Minimum..Maximum throws ArgumentOutOfRangeException, so an
                ' out-of-range reading leaves the bar unchanged.
                If copiedBytes / 1000 >= Progress.ProgressBar1.Minimum And copiedBytes / 1000 <= Progress.ProgressBar1.Maximum Then
                    Progress.ProgressBar1.Value = CInt(copiedBytes / 1000)
                End If


                System.Windows.Forms.Application.DoEvents()
                Progress.Label1.Refresh()
            End While
            ' A short total marks the pull as failed, so no conversion follows.
            If totalSize > copiedBytes Then foundResultsDb = False

            Progress.Hide()
        Else

            ' This branch covers folders without results_*.db files: each file named exactly
            ' results.db is copied on its own.
            For Each item As PortableDeviceObject In folder.Files
                If TypeOf item Is PortableDeviceFile Then

                    Dim pdFile = DirectCast(item, PortableDeviceFile)
                    If pdFile.filename.Equals("results.db") Then

                        foundResultsDb = True
                        foundMultiDbs = False

                        'Fill up the progress bar.
                        Dim fileSize As String = pdFile.size


                        Dim totalSizeText As String = FormatBytes(fileSize)

                        Progress.ProgressBar1.Value = 0
                        Progress.ProgressBar1.Minimum = 0
                        ' fileSize is a String here and the division converts it, so a size of
                        ' 1500000 gives a Maximum of 1500.
                        Progress.ProgressBar1.Maximum = CInt(fileSize / 1000)

                        ' Show the progress dialog.
                        Progress.Show()

                        Dim dirout As String
                        dirout = Application.StartupPath & "\export_" & DateTime.Now.ToString.Replace(":", "_").Replace("/", "_") & "\"
                        Dim folderDialog As New FolderBrowserDialog
                        folderDialog.ShowNewFolderButton = True
                        folderDialog.Description = "Choose output location."

                        If folderDialog.ShowDialog = DialogResult.OK Then
                            dirout = folderDialog.SelectedPath & "\export_" & DateTime.Now.ToString.Replace(":", "_").Replace("/", "_") & "\"
                            Progress.destinationLabel.Text = "Destination: " & dirout
                        Else
                            foundResultsDb = False
                            foundMultiDbs = False
                            cancelledPull = True
                            Progress.Hide()
                            Exit Sub
                        End If
                        If System.IO.Directory.Exists(dirout) = False Then
                            System.IO.Directory.CreateDirectory(dirout)
                        End If

                        Dim fileout As String = "results.db"
                        ' fileoutPath is the file the poll below watches, and params.fileout also
                        ' tells PullAndConvertButton_Click which file to convert.
                        Dim fileoutPath As String = dirout & fileout

                        params.device = device
                        params.item = item
                        params.dirout = dirout
                        params.fileout = fileout

                        Dim t As Thread = New System.Threading.Thread(AddressOf DoWork)
                        t.Start(params)

                        Dim copiedBytes As Long = 0
                        Dim fileBytes As Long = CLng(fileSize)
                        ' A transfer that fails leaves the file short, so the wait also ends with the worker.
                        Dim workerDone As Boolean = False

                        ' Uses the same polling as the multi-file branch, but watches the single
                        ' output file.
                        While fileBytes > copiedBytes And Not workerDone
                            ' Read before the size, so that a finished worker's file is measured whole.
                            workerDone = Not t.IsAlive

                            Dim file As System.IO.FileInfo
                            file = New System.IO.FileInfo(fileoutPath)
                            If file.Exists Then
                                copiedBytes = file.Length
                            End If

                            ' Increment the progress bar.
                            Progress.Label1.Text = "Copied " & FormatBytes(CStr(copiedBytes)) & " of " & totalSizeText

                            If copiedBytes / 1000 >= Progress.ProgressBar1.Minimum And copiedBytes / 1000 <= Progress.ProgressBar1.Maximum Then
                                Progress.ProgressBar1.Value = CInt(copiedBytes / 1000)
                            End If


                            System.Windows.Forms.Application.DoEvents()
                            Progress.Label1.Refresh()
                        End While
                        ' Nothing is deleted from the instrument, or converted, after a short copy.
                        If fileBytes > copiedBytes Then foundResultsDb = False

                        ' The source file on the device is deleted only when the menu option is
                        ' checked and the copy has reached its full size.
                        If DeleteAfterPullToolStripMenuItem.Checked And foundResultsDb Then

                            params.device.DeleteFile(DirectCast(params.item, PortableDeviceFile))

                        End If


                        Progress.Hide()

                    End If

                End If

            Next


        End If

    End Sub

    ''' <summary>
    ''' Runs on the worker thread started by PullResultsFromFolder. A failed download is only
    ''' logged; the UI loop notices it when the thread ends with a short file.
    ''' </summary>
    Shared Sub DoWork(ByVal params)

        Try

            params.device.DownloadFile(DirectCast(params.item, PortableDeviceFile), params.dirout)

        Catch

            Console.WriteLine("DoWork exception")

        End Try


    End Sub
    ''' <summary>
    ''' Copies each listed file in turn. After a failure, the device connection is dropped and
    ''' reopened before the next file; a failed reconnect is logged and the loop still continues.
    ''' </summary>
    Shared Sub DoWorkMultipleFiles(ByVal paramsmulti)

        For Each item As PortableDeviceObject In paramsmulti.items


            Try
                Dim filename = DirectCast(item, PortableDeviceFile).filename
                Console.WriteLine("transferring: " & filename)

                paramsmulti.device.DownloadFile(DirectCast(item, PortableDeviceFile), paramsmulti.dirout)

            Catch ex As Exception

                Console.WriteLine("DoWorkMultipleFiles exception: " & ex.Message)

                Try
                    paramsmulti.device.Disconnect()
                    paramsmulti.device.Connect()
                Catch ex2 As Exception
                    Console.WriteLine("paramsmulti Connect exception: " & ex2.Message)
                End Try


            End Try

        Next item

    End Sub

    ''' <summary>
    ''' Takes a byte count as text and relies on implicit numeric conversion for the comparisons.
    ''' The thresholds are powers of 1024, shown with two decimals: 1536 gives 1.50 KB and 1048576
    ''' gives 1.00 MB. Values under 1024 are truncated to whole numbers, so 500 gives 500 Bytes.
    ''' </summary>
    Public Shared Function FormatBytes(ByVal Bytes As String) As String

        If Bytes >= 1073741824 Then
            Return Format((Bytes / 1024) / 1024 / 1024, "#0.00") & " GB"
        ElseIf Bytes >= 1048576 Then
            Return Format((Bytes / 1024) / 1024, "#0.00") & " MB"
        ElseIf Bytes >= 1024 Then
            Return Format(Bytes / 1024, "#0.00") & " KB"
        ElseIf Bytes < 1024 Then
            Return Fix(Bytes) & " Bytes"
        Else
            Return "error"
        End If

    End Function

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Collapses to the basic layout: every advanced and download button is hidden, along with the
    ''' viewer menu item, and the form shrinks to 234 by 184 so only the remaining controls show.
    ''' </summary>
    Private Sub BasicToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BasicToolStripMenuItem.Click
        ViewerToolStripMenuItem.Visible = False

        UpdateSAButton.Hide()
        downloadSoftwareButton.Hide()
        downloadUpdateButton.Hide()
        downloadBetaButton.Hide()
        downloadInstallBetaButton.Hide()

        PullDataButton.Hide()
        ChangeTimeButton.Hide()
        ChangeTimezoneButton.Hide()
        pullProfilesButton.Hide()
        pushProfilesButton.Hide()
        pullLogButton.Hide()
        convertLogExcelButton.Hide()
        PullSettingsButton.Hide()
        PushSettingsButton.Hide()
        MTPPullButton.Hide()
        convertButton.Hide()

        Me.Height = 184
        Me.Width = 234
    End Sub

    ''' <summary>
    ''' Restores the advanced layout at a height of 626. The download buttons are not shown here and
    ''' stay hidden.
    ''' </summary>
    Private Sub AdvancedADBToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AdvancedADBToolStripMenuItem.Click
        ViewerToolStripMenuItem.Visible = True

        UpdateSAButton.Show()
        PullDataButton.Show()
        ChangeTimeButton.Show()
        ChangeTimezoneButton.Show()
        pullProfilesButton.Show()
        pushProfilesButton.Show()
        pullLogButton.Show()
        convertLogExcelButton.Show()
        PullSettingsButton.Show()
        PushSettingsButton.Show()
        MTPPullButton.Show()
        convertButton.Show()

        Me.Height = 626
        Me.Width = 234
    End Sub

    ''' <summary>
    ''' Starts the adb server in the background, then applies the basic layout. Unlike
    ''' BasicToolStripMenuItem_Click, this leaves MTPPullButton and convertButton as the designer
    ''' set them.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BackgroundWorker1.RunWorkerAsync()


        UpdateSAButton.Hide()
        downloadSoftwareButton.Hide()
        downloadUpdateButton.Hide()
        downloadBetaButton.Hide()
        downloadInstallBetaButton.Hide()

        PullDataButton.Hide()
        ChangeTimeButton.Hide()
        ChangeTimezoneButton.Hide()
        pullProfilesButton.Hide()
        pushProfilesButton.Hide()
        pullLogButton.Hide()
        convertLogExcelButton.Hide()
        PullSettingsButton.Hide()
        PushSettingsButton.Hide()

        Me.Height = 184
        Me.Width = 234

    End Sub

    ''' <summary>
    ''' Runs after DoWork whether or not the server started, because DoWork catches its own
    ''' exceptions.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        adbstart = True
    End Sub

    ''' <summary>
    ''' Redirecting standard output requires UseShellExecute to be False. ReadToEnd blocks this
    ''' worker, not the form, until adb closes its output.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            Dim P As New Process
            P.StartInfo = New ProcessStartInfo(Application.StartupPath & "\adb\adb.exe", "start-server")
            P.StartInfo.UseShellExecute = False
            P.StartInfo.CreateNoWindow = True
            P.StartInfo.RedirectStandardOutput = True
            P.Start()

            Dim output As String
            Using reader As System.IO.StreamReader = P.StandardOutput
                output = reader.ReadToEnd()
            End Using

            Console.WriteLine("BackgroundWorker1_DoWork " & output)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Console.WriteLine("adbserver start exception")
            Console.WriteLine(ex.Message)
        End Try

    End Sub

    Private Sub OpenOutputButton_Click(sender As Object, e As EventArgs) Handles OpenOutputButton.Click
        Dim OutputFolder As String
        OutputFolder = Application.StartupPath
        ' Opens the application's own folder in Explorer. Pulls made through the folder dialogs
        ' land wherever the user chose instead.
        Process.Start("explorer.exe", OutputFolder)
    End Sub

    Private Sub PullAndConvertButton_Click(sender As Object, e As EventArgs) Handles PullAndConvertButton.Click

        ' MTPPullButton_Click runs to completion first, including its copy loops, so the flags and
        ' parameter fields are final when it returns.
        MTPPullButton_Click(sender, e)

        If foundResultsDb = True Then
            Dim t As Thread = New Thread(AddressOf convertDB)
            If foundMultiDbs = True Then
                ' Conversion runs on a new thread. For a multi-file pull, only the first file in
                ' the list is converted.
                t.Start(paramsmulti.dirout & DirectCast(paramsmulti.items.Item(0), PortableDeviceFile).filename)
            Else
                t.Start(params.dirout & params.fileout)
            End If

        End If

    End Sub

    Private Sub downloadInstallBetaButton_Click(sender As Object, e As EventArgs) Handles downloadInstallBetaButton.Click


        Dim passcode As String = "Please enter the password for this function, please contact VeltaRio for more info."
        Dim password As String
        password = InputBox(passcode, "Password Needed")
        ' Only input containing the expected text proceeds; a cancelled InputBox returns an empty
        ' string, so nothing happens.
        If password.Contains("sasv") Then

            Dim outputLocation As String = Application.StartupPath & "\SurfaceAnalystBeta.apk"

            ' Raising installBetaSoftware before the download is the only difference between this
            ' handler and downloadBetaButton_Click.
            installBetaSoftware = True

            DownloadFile("http://www.betadownloads.example/SurfaceAnalystBeta.apk", outputLocation)
        End If


    End Sub

    Private Sub downloadBetaButton_Click(sender As Object, e As EventArgs) Handles downloadBetaButton.Click

        Dim passcode As String = "Please enter the password for this function, please contact VeltaRio for more info."
        Dim password As String
        password = InputBox(passcode, "Password Needed")
        If password.Contains("sasv") Then

            Dim outputLocation As String = Application.StartupPath & "\SurfaceAnalystBeta.apk"

            DownloadFile("http://www.betadownloads.example/SurfaceAnalystBeta.apk", outputLocation)
        End If

    End Sub

    Private Sub InstallDriverToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InstallDriverToolStripMenuItem.Click

        MsgBox("Driver installer will now launch when you press 'ok', please tether Surface Analyst to the PC using the USB cable,then inside the installer please press 'y' then 'enter' three times, then click 'next', and finally 'finish'.")

        Dim startInfo As System.Diagnostics.ProcessStartInfo
        startInfo = New System.Diagnostics.ProcessStartInfo
        startInfo.FileName = Application.StartupPath & "\advanced mode install\AdbDriverInstaller.exe"
        startInfo.Arguments = "shell am start -n BELVILOR.SurfaceAnalyst/BELVILOR.SurfaceAnalyst.main"

        ' The installer is started without waiting, so the handler returns as soon as it launches.
        Process.Start(startInfo)


    End Sub

    Private Sub BasicModeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BasicModeToolStripMenuItem.Click

        ' The help file name is relative, so Notepad looks for it from the current working
        ' directory.
        Process.Start("Notepad.Exe", "README SurfaceAnalystManager.txt")

    End Sub

    Private Sub AdvancedModeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AdvancedModeToolStripMenuItem.Click

        Process.Start("Notepad.Exe", "README SurfaceAnalystManager Advanced.txt")
    End Sub

    Private Sub MoreHelpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MoreHelpToolStripMenuItem.Click

        MsgBox("Please call VeltaRio at (+1) 555-010-0199 if you need asssistance.")
    End Sub

    Private Sub InstalldbViewerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InstalldbViewerToolStripMenuItem.Click

        Dim startInfo As System.Diagnostics.ProcessStartInfo
        startInfo = New System.Diagnostics.ProcessStartInfo
        startInfo.FileName = Application.StartupPath & "\advanced mode install\SQLiteExpertPersSetup.exe"

        Process.Start(startInfo)


    End Sub

    Private Sub ViewerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ViewerToolStripMenuItem.Click
        ' Shows the default instance of Form4 by making it visible.
        Form4.Visible = True
    End Sub



End Class
