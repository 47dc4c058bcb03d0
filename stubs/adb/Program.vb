' Stand-in for adb, the Android Debug Bridge that reaches the instrument. The instrument is the
' folder device/ beside the program, one level above this adb folder; no such folder means no
' instrument. Each command is done for real on that folder, with adb's exit codes: 0 done,
' 1 failed.
Module Program
    Private ReadOnly DeviceRoot As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(LocalPath(Reflection.Assembly.GetEntryAssembly().Location)), "..", "device"))

    Function Main(args As String()) As Integer
        If args.Length = 0 Then Return Fail("adb: no command given")
        Select Case args(0)
            Case "start-server"
                Return 0
            Case "devices"
                Console.WriteLine("List of devices attached")
                If Directory.Exists(DeviceRoot) Then
                    Console.WriteLine("0123456789ABCDEF       device" & If(args.Contains("-l"), " product:nitrogen6x model:nitrogen6x device:nitrogen6x", ""))
                End If
                Return 0
        End Select
        If Not Directory.Exists(DeviceRoot) Then Return Fail("adb: error: no devices/emulators found")
        Select Case args(0)
            Case "pull"
                Return Copy(OnDevice(args(1)), LocalPath(args(2)))
            Case "push"
                Return Copy(LocalPath(args(1)), OnDevice(args(2)))
            Case "install"
                Dim apk As String = LocalPath(args.Last())
                If Copy(apk, OnDevice("data/app/" & Path.GetFileName(apk))) <> 0 Then Return 1
                Console.WriteLine("Success")
                Return 0
            Case "exec-out"
                Dim screen As String = OnDevice("screen.png")
                If Not File.Exists(screen) Then Return Fail("screencap: no screen")
                Dim png As Byte() = File.ReadAllBytes(screen)
                Using output As Stream = Console.OpenStandardOutput()
                    output.Write(png, 0, png.Length)
                End Using
                Return 0
            Case "shell"
                If args.Length = 3 AndAlso args(1) = "ls" Then Return List(args(2))
                Using LockShellLog()
                    File.AppendAllText(OnDevice("shell.log"), String.Join(" ", args.Skip(1)) & Environment.NewLine)
                End Using
                Return 0
        End Select
        Return Fail("adb: unknown command " & args(0))
    End Function

    ' "storage/sdcard0/results*.db" lists the matching files under their instrument paths.
    Private Function List(pattern As String) As Integer
        Dim folder As String = Path.GetDirectoryName(pattern.TrimStart("/"c))
        Dim matches As String() = If(Directory.Exists(OnDevice(folder)), Directory.GetFiles(OnDevice(folder), Path.GetFileName(pattern)), New String() {})
        If matches.Length = 0 Then Return Fail("ls: " & pattern & ": No such file or directory")
        Array.Sort(matches, StringComparer.Ordinal)
        For Each match As String In matches
            Console.WriteLine(folder & "/" & Path.GetFileName(match))
        Next
        Return 0
    End Function

    ' Several adb processes may append to shell.log at once (the viewer's taps and keys): a lock
    ' file, made only if it does not exist yet, lets one at a time in.
    Private Function LockShellLog() As FileStream
        For attempt As Integer = 1 To 500
            Try
                Return New FileStream(OnDevice("shell.log.lock"), FileMode.CreateNew, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose)
            Catch ex As IOException
                Threading.Thread.Sleep(10)
            End Try
        Next
        Throw New IOException("shell.log stays locked")
    End Function

    Private Function Copy(source As String, destination As String) As Integer
        If Not File.Exists(source) Then Return Fail("adb: error: cannot stat '" & source & "': No such file or directory")
        Directory.CreateDirectory(Path.GetDirectoryName(destination))
        File.Copy(source, destination, True)
        Console.WriteLine(source & ": 1 file transferred")
        Return 0
    End Function

    Private Function OnDevice(instrumentPath As String) As String
        Return Path.Combine(DeviceRoot, instrumentPath.TrimStart("/"c))
    End Function

    ' Paths from the program, and the path it started this adb by, are Windows paths.
    Private Function LocalPath(windowsPath As String) As String
        Return Path.GetFullPath(windowsPath.Replace("\"c, Path.DirectorySeparatorChar))
    End Function

    Private Function Fail(message As String) As Integer
        Console.Error.WriteLine(message)
        Return 1
    End Function
End Module
