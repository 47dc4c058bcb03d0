Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Under the test host the program's folder (Application.StartupPath) is the host's own. A job
''' test lays there what the program has beside SurfaceLab.exe: the adb and installer stand-ins,
''' and the instrument's device/ folder when one is connected, in place of any an aborted run left.
''' Dispose removes all it added.
''' </summary>
Class ProgramFolder
    Implements IDisposable
    Public ReadOnly Folder As String = Application.StartupPath
    Public ReadOnly Device As String = Path.Combine(Folder, "device")
    Public ReadOnly Storage As String = Path.Combine(Device, "storage", "sdcard0")
    Private ReadOnly before As String()

    Sub New(Optional connected As Boolean = True)
        For Each leftover In {"adb", "advanced mode install", "device"}.Select(Function(name) Path.Combine(Folder, name)).Where(AddressOf Directory.Exists)
            Directory.Delete(leftover, True)
        Next
        before = Directory.GetFileSystemEntries(Folder)
        For Each name In {"adb", "advanced mode install"}
            Directory.CreateDirectory(Path.Combine(Folder, name))
            For Each file In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name))
                IO.File.Copy(file, Path.Combine(Folder, name, Path.GetFileName(file)), True)
            Next
        Next
        If connected Then Directory.CreateDirectory(Storage)
    End Sub

    Function ShellLog() As String
        Dim log = Path.Combine(Device, "shell.log")
        Return If(IO.File.Exists(log), IO.File.ReadAllText(log), "")
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        For Each entry In Directory.GetFileSystemEntries(Folder).Except(before)
            If Directory.Exists(entry) Then Directory.Delete(entry, True) Else IO.File.Delete(entry)
        Next
    End Sub
End Class

''' <summary>
''' Answers the modal dialogs that a handler opens, in turn, the way a user would: a file name or
''' a text typed into a file dialog or an input box, a folder chosen in a folder dialog, then OK;
''' Nothing presses Cancel. Message boxes get OK, and their texts are kept in Messages.
''' </summary>
Class DialogAnswers
    Implements IDisposable
    Public ReadOnly Messages As New List(Of String)
    ' What the user does while each dialog is open, before it is answered.
    Public WhileOpen As Action
    Private ReadOnly replies As Queue(Of String)
    Private ReadOnly answered As New HashSet(Of Form)
    Private ReadOnly timer As New Timer With {.Interval = 50}

    Sub New(ParamArray replies As String())
        Me.replies = New Queue(Of String)(replies)
        AddHandler timer.Tick, AddressOf Answer
        timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.Visible).Except(answered).ToList()
            answered.Add(dialog)
            If WhileOpen IsNot Nothing Then WhileOpen()
            Dim message = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If message IsNot Nothing Then
                Messages.Add(message.GetValue(dialog))
                dialog.AcceptButton.PerformClick()
                Continue For
            End If
            Dim reply = replies.Dequeue()
            If reply Is Nothing Then
                dialog.CancelButton.PerformClick()
                Continue For
            End If
            Dim tree = All(dialog).OfType(Of TreeView)().FirstOrDefault()
            If tree IsNot Nothing Then
                Dim browser = tree.GetType().GetField("parentDialog", BindingFlags.NonPublic Or BindingFlags.Instance)
                CType(browser.GetValue(tree), FolderBrowserDialog).SelectedPath = reply
            Else
                All(dialog).First(Function(c) TypeOf c Is TextBox OrElse
                    (TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown)).Text = reply
            End If
            dialog.AcceptButton.PerformClick()
        Next
    End Sub

    Private Shared Function All(control As Control) As IEnumerable(Of Control)
        Return control.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(All(c)))
    End Function

    ' Pumps the UI until a message box with this text has been answered.
    Sub WaitForMessage(text As String, Optional seconds As Integer = 30)
        Pump(Function() Messages.Any(Function(m) m.Contains(text)), seconds)
        Assert.Contains(Messages, Function(m) m.Contains(text))
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class

''' <summary>
''' A Windows program that the handlers start by name (explorer.exe, Notepad.Exe), as a script on
''' PATH that notes the command line it was given, one line a call.
''' </summary>
Class ProgramOnPath
    Implements IDisposable
    Private ReadOnly searchPath As String = Environment.GetEnvironmentVariable("PATH")
    Private ReadOnly record As String

    Sub New(name As String)
        Dim bin = NewFolder()
        record = Path.Combine(bin, "calls")
        Dim script = Path.Combine(bin, name)
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$*"" >> '" & record & "'" & vbLf)
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", bin & Path.PathSeparator & searchPath)
    End Sub

    ' Waits for the given number of calls and returns their command lines.
    Function Calls(count As Integer) As String()
        Pump(Function() File.Exists(record) AndAlso File.ReadAllLines(record).Length >= count, 10)
        Return If(File.Exists(record), File.ReadAllLines(record), New String() {})
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("PATH", searchPath)
    End Sub
End Class

Module Handlers
    ' Runs one of a form's event handlers, as a click on its button or menu item does.
    Sub Click(form As Form, handler As String)
        form.GetType().GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, EventArgs.Empty})
    End Sub

    ' Pumps the UI until done is true or the time is up.
    Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Not done() AndAlso Date.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub
End Module
