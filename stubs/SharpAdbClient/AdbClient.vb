' Stand-in for the SharpAdbClient library, which NuGet does not serve: the members Form4 calls,
' done by running the adb program in the adb folder beside the running program.

Public Class DeviceData
    Public Property Name As String
End Class

Public Class AdbClient
    Public Shared ReadOnly Property Instance As New AdbClient

    ' One entry per line of "adb devices -l" in the device state; Name is its device: field.
    Public Function GetDevices() As List(Of DeviceData)
        Dim devices As New List(Of DeviceData)
        For Each line As String In Text.Encoding.UTF8.GetString(RunAdb("devices -l")).Split(ControlChars.Lf)
            Dim fields As String() = line.Split({" "c, ControlChars.Tab, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
            If fields.Length < 2 OrElse fields(1) <> "device" Then Continue For
            Dim device As New DeviceData With {.Name = ""}
            For Each field As String In fields
                If field.StartsWith("device:") Then device.Name = field.Substring("device:".Length)
            Next
            devices.Add(device)
        Next
        Return devices
    End Function

    ' The instrument's screen, as the PNG that "adb exec-out screencap -p" writes.
    Public Function GetFrameBufferAsync(device As DeviceData, cancellationToken As CancellationToken) As Task(Of Image)
        Return Task.Run(Function()
                            Using png As New MemoryStream(RunAdb("exec-out screencap -p"))
                                Return CType(New Bitmap(Image.FromStream(png)), Image)
                            End Using
                        End Function, cancellationToken)
    End Function

    Private Shared Function RunAdb(arguments As String) As Byte()
        Dim programFolder As String = Path.GetDirectoryName(Path.GetFullPath(Environment.GetCommandLineArgs()(0)))
        Dim startInfo As New ProcessStartInfo(Path.Combine(programFolder, "adb", "adb.exe"), arguments)
        startInfo.UseShellExecute = False
        startInfo.RedirectStandardOutput = True
        Using adb As Process = Process.Start(startInfo), output As New MemoryStream
            adb.StandardOutput.BaseStream.CopyTo(output)
            adb.WaitForExit()
            If adb.ExitCode <> 0 Then Throw New IOException("adb " & arguments & " failed")
            Return output.ToArray()
        End Using
    End Function
End Class
