Imports System.Reflection

''' <summary>
''' Runs the viewer form against a program folder whose device holds screen.png, and checks frames,
''' input commands, the error path and the 4:3 layout.
''' </summary>
Public Class ViewerTests
    <Fact>
    Public Sub ViewerShowsFramesAndSendsTapsAndKeys()
        Using program As New ProgramFolder(), answers As New DialogAnswers(), screen As New Bitmap(320, 240)
            screen.Save(Path.Combine(program.Device, "screen.png"), Imaging.ImageFormat.Png)
            Dim viewer As New SurfaceLab.Form4()
            viewer.Show()
            Pump(Function() viewer.PictureBox1.Image IsNot Nothing)
            Dim first = viewer.PictureBox1.Image
            Assert.Equal(New Size(320, 240), first.Size)
            ' A later frame must be a new Image object, not the first one drawn again.
            Pump(Function() viewer.PictureBox1.Image IsNot first)
            Assert.NotSame(first, viewer.PictureBox1.Image)
            ' The replaced frame is released.
            Assert.Throws(Of ArgumentException)(Function() first.Width)

            ' A click at the box's centre must map to the centre of the 320x240 screen, so the
            ' expected tap is 160 120 whatever size the box has.
            Dim middle As New MouseEventArgs(MouseButtons.Left, 1, viewer.PictureBox1.Width \ 2, viewer.PictureBox1.Height \ 2, 0)
            viewer.GetType().GetMethod("PictureBox1_MouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(viewer, {viewer.PictureBox1, middle})
            Click(viewer, "Button1_Click")
            Click(viewer, "Button2_Click")
            ' Waits until the shell log splits into more than three pieces on line feeds, which is
            ' enough for the tap and both key events.
            Pump(Function() program.ShellLog().Split(ControlChars.Lf).Length > 3)
            Dim log = program.ShellLog()
            Assert.Contains("input tap 160 120", log)
            Assert.Contains("input keyevent 90", log)
            Assert.Contains("input keyevent 91", log)

            viewer.Close()
            ' After Close the test waits for the background worker to stop, so no frame fetch
            ' outlives the test.
            Pump(Function() Not viewer.BackgroundWorker1.IsBusy, 5)
            Assert.Empty(answers.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ViewerWithoutInstrumentSaysSoAndCloses()
        Using program As New ProgramFolder(connected:=False), answers As New DialogAnswers()
            Dim viewer As New SurfaceLab.Form4()
            viewer.Show()

            Assert.Equal({"Error connecting to device, contact Contoso Instruments for more help."}, answers.Messages)
            ' After its single error message the viewer must no longer be visible.
            Assert.False(viewer.Visible)
        End Using
    End Sub

    ' The view keeps 4:3 whether the form is too wide or too tall for it.
    <Fact>
    Public Sub ResizingKeepsTheViewAtFourToThree()
        Dim viewer As New SurfaceLab.Form4()
        For Each size In {New Size(1200, 500), New Size(500, 900)}
            viewer.Size = size
            ' sizechange is called directly with the new size.
            viewer.sizechange(viewer)
            ' A tolerance of 4 allows rounding: 400x300 gives 0, and 401x300 gives 3.
            Assert.InRange(viewer.PictureBox1.Width * 3 - viewer.PictureBox1.Height * 4, -4, 4)
            ' The view must end at or left of Button1's left edge.
            Assert.InRange(viewer.PictureBox1.Right, 0, viewer.Button1.Left)
        Next
    End Sub
End Class
