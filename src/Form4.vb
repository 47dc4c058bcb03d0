' Mirrors an Android device's screen in PictureBox1 through adb and sends clicks and two button
' presses back to it as input events. Load checks the adb devices listing, picks the device
' through AdbClient, starts BackgroundWorker1 and lays out the form. Each worker run fetches one
' framebuffer into theimage on a background thread. Its completion handler shows that frame on the
' UI thread and starts the next run, so frames are polled continuously while the form is visible.
' A failed fetch or worker error hides and closes the form, and resizing keeps the picture at 4:3
' beside the buttons.
Imports SharpAdbClient
Imports System.Threading

Public Class Form4
    ''' <summary>
    ''' Set in Load to the last listed device whose name contains the marker, and passed to every
    ''' framebuffer fetch.
    ''' </summary>
    Dim device As DeviceData
    ''' <summary>
    ''' Written by the worker thread and read on the UI thread only after the run completes, so the
    ''' two never touch it at once.
    ''' </summary>
    Private theimage As System.Drawing.Image
    ''' <summary>
    ''' Set when a fetch throws; the completion handler then shows the connection-lost message
    ''' instead of polling again.
    ''' </summary>
    Dim failedGet As Boolean = False
    ''' <summary>
    ''' While true, the SizeChanged handler returns at once, so layout during SoftResize is not run
    ''' a second time.
    ''' </summary>
    Dim resizeEnding As Boolean = False


    Private Sub Form4_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim p As New Process

        Dim psi As New ProcessStartInfo(Application.StartupPath + "\adb\adb.exe", "devices")
        psi.UseShellExecute = False
        psi.CreateNoWindow = True
        psi.RedirectStandardOutput = True
        p.StartInfo = psi
        p.Start()
        Dim output As String
        ' ReadToEnd blocks until adb closes its output, so the check below sees the full device
        ' list.
        Using streamReader As IO.StreamReader = p.StandardOutput
            output = streamReader.ReadToEnd()
        End Using
        Console.WriteLine(output)

        ' Either marker string in the listing is enough to continue; with neither, the form closes
        ' before any polling starts.
        If Not output.Contains("0123456789ABCDEF") And Not output.Contains("5555") Then
            MessageBox.Show("Error connecting to device, contact Contoso Instruments for more help.")
            Me.Close()
            Exit Sub
        End If
        Console.WriteLine("load form 4")

        Try
            Dim NumDevices As Integer = AdbClient.Instance.GetDevices.Count
            ' The loop does not stop at a match, so a later matching device replaces an earlier
            ' one.
            For i = 0 To NumDevices - 1
                Console.WriteLine(AdbClient.Instance.GetDevices.ElementAt(i).Name)

                If AdbClient.Instance.GetDevices.ElementAt(i).Name.Contains("nitrogen6x") Then
                    device = AdbClient.Instance.GetDevices.ElementAt(i)
                End If

            Next
        Catch
            MessageBox.Show("Error connecting the SA to the PC.")
            Me.Close()
            Exit Sub
        End Try

        BackgroundWorker1.RunWorkerAsync()


        ' In Load the sender is the form itself, so layout uses the form's outer size.
        SoftResize(sender)

    End Sub


    Private Sub PictureBox1_MouseClick(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseClick
        Dim valuex As Integer = e.Location.X
        Dim valuey As Integer = e.Location.Y
        Console.WriteLine(valuex & " " & valuey)

        ' Scales the click to the 320x240 device space: a click at (150,100) on a 600x450 box
        ' gives 0.25 and 0.222, then 80 and 53.
        Dim ratiox As Double = valuex / PictureBox1.Width
        Dim ratioy As Double = valuey / PictureBox1.Height

        Console.WriteLine(ratiox & " " & ratioy)

        Dim newrx As Integer = ratiox * 320
        Dim newry As Integer = ratioy * 240

        Console.WriteLine(newrx & " " & newry)


        Dim processStartInfo As ProcessStartInfo = New ProcessStartInfo()
        processStartInfo.FileName = Application.StartupPath + "\adb\adb.exe"
        processStartInfo.Arguments = "shell input tap " & newrx & " " & newry
        processStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        ' The process is started and not waited on, so taps are sent without blocking the UI.
        Process.Start(processStartInfo)


    End Sub


    ''' <summary>
    ''' Runs on the UI thread after DoWork returns and drives the polling loop by restarting the
    ''' worker.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        If Not e.Error Is Nothing Then
            Console.WriteLine("BackgroundWorker1_RunWorkerCompleted " & e.Error.ToString)
        End If
        Try
            ' The frame that is replaced is released; a failed fetch leaves the same frame in place.
            Dim shownImage As System.Drawing.Image = PictureBox1.Image
            PictureBox1.Image = theimage
            If shownImage IsNot Nothing AndAlso shownImage IsNot theimage Then shownImage.Dispose()


            ' Once the form is hidden, no new run is started, which ends the loop.
            If Me.Visible Then
                If Not e.Error Is Nothing Or failedGet Then
                    Console.WriteLine(e.Error)

                    Me.Hide()

                    MsgBox("Connection to the Surface Analyst Lost")
                    Me.Close()
                Else
                    BackgroundWorker1.RunWorkerAsync()

                End If
            End If


        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Console.WriteLine("BackgroundWorker1 " & "Stack Trace: " + ControlChars.CrLf + ex.StackTrace)
            Console.WriteLine("BackgroundWorker1 " & "Operation failed " & System.DateTime.Now.Millisecond)
            Me.Hide()

            MsgBox("Connection to the Surface Analyst Lost")
            Me.Close()
        End Try
    End Sub

    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            ' Blocks the worker thread until the frame arrives; any failure surfaces here as an
            ' exception and leaves theimage unchanged.
            theimage = AdbClient.Instance.GetFrameBufferAsync(device, CancellationToken.None).Result
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Console.WriteLine("Stack Trace: " + ControlChars.CrLf + ex.StackTrace)
            Console.WriteLine("BackgroundWorker1_DoWork failed " & System.DateTime.Now.Millisecond)
            failedGet = True

        End Try
    End Sub

    Public Sub SoftResize(ByVal myControl As Control)
        Me.resizeEnding = True
        Me.sizechange(myControl)
        resizeEnding = False
    End Sub

    Private Sub Form4_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        SoftResize(sender)


    End Sub

    Public Sub sizechange(ByVal myControl As Control)
        Dim extraSpacing As Integer = 10
        ' Leaves room for Button1 and margins: an 800x600 form with a 100x40 button gives 660 by
        ' 520.
        Dim newwidth As Integer = myControl.Size.Width - Button1.Width - extraSpacing * 3 - 10
        Dim newheight As Integer = myControl.Size.Height - Button1.Height - extraSpacing * 3 - 10

        ' Shrinks whichever side is too long to keep 4:3; with 660x520, 495 is not more than 520,
        ' so the height becomes 495.
        If newwidth * 0.75 > newheight Then
            newwidth = (4 / 3) * newheight
        Else
            newheight = 0.75 * newwidth
        End If

        PictureBox1.Width = newwidth
        PictureBox1.Height = newheight
        ' Centers the picture and button column together within the client area.
        PictureBox1.Top = (Me.ClientSize.Height / 2) - (PictureBox1.Height + Button1.Height + extraSpacing) / 2
        PictureBox1.Left = (Me.ClientSize.Width / 2) - (PictureBox1.Width + Button1.Width + extraSpacing) / 2


        Button1.Left = PictureBox1.Right + extraSpacing
        Button2.Left = PictureBox1.Right + extraSpacing
        Button1.Top = PictureBox1.Top + extraSpacing * 2
        Button2.Top = Button1.Bottom + extraSpacing
    End Sub
    Private Sub Form4_Resize(sender As Object, e As EventArgs) Handles Me.Resize


    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Stopping first makes each tick start exactly one fetch.
        Timer1.Stop()
        BackgroundWorker1.RunWorkerAsync()
    End Sub

    Private Sub Form4_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged

        If resizeEnding Then
            Exit Sub
        End If
        sizechange(sender)

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Sends the key code to the device, then returns focus to the picture.
        SendKeyPress("90")
        PictureBox1.Focus()

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        SendKeyPress("91")
        PictureBox1.Focus()


    End Sub

    Sub SendKeyPress(ByVal KeyCode As String)
        Dim processStartInfo As ProcessStartInfo = New ProcessStartInfo()
        processStartInfo.FileName = Application.StartupPath + "\adb\adb.exe"
        processStartInfo.Arguments = "shell input keyevent " & KeyCode
        processStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Process.Start(processStartInfo)


    End Sub
End Class
