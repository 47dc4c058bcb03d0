' Stand-in for the Windows installers in "advanced mode install" (the adb driver installer and
' the database viewer's setup): the build copies it there under both names. It only shows that
' it ran, under which name and with what arguments, on its output and in installer.log beside it.
Module Program
    Sub Main(args As String())
        Dim self As String = Path.GetFullPath(Environment.GetCommandLineArgs()(0).Replace("\"c, Path.DirectorySeparatorChar))
        Dim line As String = Path.GetFileName(self) & " ran with arguments: " & String.Join(" ", args)
        Console.WriteLine(line)
        File.AppendAllText(Path.Combine(Path.GetDirectoryName(self), "installer.log"), line & Environment.NewLine)
    End Sub
End Module
