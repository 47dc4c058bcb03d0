''' <summary>
''' Drives the main form's pull, pull-and-convert and open-output handlers against a prepared
''' program folder and answered dialogs, then checks what lands in the chosen output folder and
''' which messages were shown. A successful pull is expected to create one export_* subfolder in the
''' folder that the dialog returns, and Pulled reads the file names back from it. Failure cases
''' expect a single "Can't find results database" message. Several cases loop over a lone results.db
''' and a pair of numbered databases, with new folders each round.
''' </summary>
Public Class MtpTests
    Private Shared Function Pulled(target As String) As String()
        ' Single throws when the target has no export folder or more than one, so every assertion
        ' on Pulled also checks that exactly one export folder was made; names are sorted so that
        ' array comparisons don't depend on file system order.
        Return Directory.GetFiles(Directory.GetDirectories(target, "export_*").Single()).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub PullResultsCopiesResultsDbWithItsFullSize()
        Dim target = NewFolder()
        Using program As New ProgramFolder(), answers As New DialogAnswers(target)
            ' New Byte(250000) {} has an upper bound of 250000, so the file holds 250001 zero
            ' bytes, which is the length asserted after the pull.
            IO.File.WriteAllBytes(Path.Combine(program.Storage, "results.db"), New Byte(250000) {})

            Click(New SurfaceLab.Form1(), "MTPPullButton_Click")

            Assert.Equal({"results.db"}, Pulled(target))
            Assert.Equal(250001, New FileInfo(Directory.GetFiles(target, "results.db", SearchOption.AllDirectories).Single()).Length)
            ' Without the delete option the source stays on the instrument, and a successful pull
            ' shows no message.
            Assert.True(IO.File.Exists(Path.Combine(program.Storage, "results.db")))
            Assert.Empty(answers.Messages)
        End Using
    End Sub

    ' results_N.db files are taken instead of results.db, all of them.
    <Fact>
    Public Sub PullResultsCopiesEveryNumberedDatabase()
        Dim target = NewFolder()
        Using program As New ProgramFolder(), answers As New DialogAnswers(target)
            For Each name In {"results.db", "results_1.db", "results_2.db"}
                IO.File.WriteAllText(Path.Combine(program.Storage, name), name)
            Next

            Click(New SurfaceLab.Form1(), "MTPPullButton_Click")

            ' results.db sits beside the numbered files yet is not among the pulled names.
            Assert.Equal({"results_1.db", "results_2.db"}, Pulled(target))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteOptionRemovesResultsDbAfterItsPull()
        Dim target = NewFolder()
        Using program As New ProgramFolder(), answers As New DialogAnswers(target)
            IO.File.WriteAllText(Path.Combine(program.Storage, "results.db"), "results")
            Dim form As New SurfaceLab.Form1()
            ' Checking this menu item is the only difference from the plain pull above.
            form.DeleteAfterPullToolStripMenuItem.Checked = True

            Click(form, "MTPPullButton_Click")

            Assert.Equal({"results.db"}, Pulled(target))
            Assert.False(IO.File.Exists(Path.Combine(program.Storage, "results.db")))
        End Using
    End Sub

    ' A subfolder's results.db is pulled once, after one folder dialog.
    <Fact>
    Public Sub ResultsInASubfolderArePulledOnce()
        Dim target = NewFolder()
        Dim again = NewFolder()
        ' Three folder answers are queued, so if the pull asked again after finding the subfolder,
        ' a second export folder would appear in again, which the last assertion rules out.
        Using program As New ProgramFolder(), answers As New DialogAnswers(target, again, again)
            Directory.CreateDirectory(Path.Combine(program.Storage, "sub"))
            IO.File.WriteAllText(Path.Combine(program.Storage, "sub", "results.db"), "results")

            Click(New SurfaceLab.Form1(), "MTPPullButton_Click")

            Assert.Equal({"results.db"}, Pulled(target))
            Assert.Empty(Directory.GetDirectories(again))
        End Using
    End Sub

    ' The instrument is unplugged while the output folder is chosen: the pull stops waiting for
    ' the files and says that no results were found, for results.db and for results_N.db files.
    <Fact>
    Public Sub UnpluggedDuringThePullSaysSo()
        For Each names In {({"results.db"}), ({"results_1.db", "results_2.db"})}
            Dim target = NewFolder()
            Using program As New ProgramFolder(), answers As New DialogAnswers(target), late As New Timer With {.Interval = 15000}
                Dim unplugged = Path.Combine(program.Device, "unplugged")
                For Each name In names
                    IO.File.WriteAllText(Path.Combine(program.Storage, name), name)
                Next
                ' Moving the storage folder away while the folder dialog is open makes the files
                ' vanish after the output folder has been chosen; the If keeps a later opening
                ' from failing on a folder that has already moved.
                answers.WhileOpen = Sub() If Directory.Exists(program.Storage) Then Directory.Move(program.Storage, unplugged)
                ' A pull that waits on regardless is ended by copying the files in.
                AddHandler late.Tick, Sub()
                                          late.Stop()
                                          For Each name In names
                                              IO.File.Copy(Path.Combine(unplugged, name), Path.Combine(Directory.GetDirectories(target, "export_*").Single(), name))
                                          Next
                                      End Sub
                late.Start()

                Click(New SurfaceLab.Form1(), "MTPPullButton_Click")

                ' late is still enabled only if the click returned before the 15000 ms interval
                ' ran out, so the pull gave up by itself and was not released by the copy.
                Assert.True(late.Enabled)
                Assert.StartsWith("Can't find results database", answers.Messages.Single())
            End Using
            ' Then the program ends (Application.Exit), which the next modal loop takes.
            Using nextDialog As New Form()
                nextDialog.ShowDialog()
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CancelledFolderDialogPullsNothing()
        ' A Nothing folder answer stands for a cancelled dialog, after which no export folder may
        ' exist in the program folder and no message may be shown.
        Using program As New ProgramFolder(), answers As New DialogAnswers(CType(Nothing, String))
            IO.File.WriteAllText(Path.Combine(program.Storage, "results.db"), "results")

            Click(New SurfaceLab.Form1(), "MTPPullButton_Click")

            Assert.Empty(Directory.GetDirectories(program.Folder, "export_*"))
            Assert.Empty(answers.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub InstrumentWithoutResultsSaysSo()
        Using program As New ProgramFolder(), answers As New DialogAnswers()
            Click(New SurfaceLab.Form1(), "MTPPullButton_Click")

            Assert.StartsWith("Can't find results database", answers.Messages.Single())
        End Using
        ' Then the program ends (Application.Exit). Under the test host that ends the next modal
        ' loop at once, which this one takes.
        Using nextDialog As New Form()
            ' Cancel confirms that the dialog was ended by the pending exit and not by an answer.
            Assert.Equal(DialogResult.Cancel, nextDialog.ShowDialog())
        End Using
    End Sub

    ' One results.db, and results_N.db files that convert as one chain.
    <Fact>
    Public Sub PullAndConvertConvertsThePulledDatabase()
        For Each names In {({"results.db"}), ({"results_1.db", "results_2.db"})}
            Dim target = NewFolder()
            Using program As New ProgramFolder(), answers As New DialogAnswers(target)
                For Each name In names
                    ' Each database gets two all-default rows from Row(), Row().
                    ResultsDb.Create(Path.Combine(program.Storage, name), {}, Row(), Row())
                Next

                Click(New SurfaceLab.Form1(), "PullAndConvertButton_Click")

                Dim html = Path.Combine(Directory.GetDirectories(target, "export_*").Single(), "results.html")
                ' Conversion finishes after the click returns, so the test waits until the HTML
                ' has been written through its closing tag before it reads the CSV beside it.
                Pump(Function() IO.File.Exists(html) AndAlso IO.File.ReadAllText(html).Contains("</html>"))
                ' The CSV holds one header line plus two rows per database: 3 lines for results.db
                ' alone, and 5 when results_1.db and results_2.db are converted as one chain.
                Assert.Equal(1 + 2 * names.Length, IO.File.ReadAllLines(Path.Combine(Path.GetDirectoryName(html), "results.csv")).Length)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub OpenOutputShowsTheProgramsFolder()
        Using explorer As New ProgramOnPath("explorer.exe")
            Click(New SurfaceLab.Form1(), "OpenOutputButton_Click")

            ' explorer must be called with the program's startup folder as its only argument.
            Assert.Equal({Application.StartupPath}, explorer.Calls(1))
        End Using
    End Sub
End Class
