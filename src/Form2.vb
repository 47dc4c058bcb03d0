''' <summary>
''' Centered on the screen each time it loads, not on its owner form.
''' </summary>
Public Class Form2


    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.CenterToScreen()
    End Sub
End Class
