Public Class Progress

    ''' <summary>
    ''' Load does nothing; centering on the parent comes from the designer.
    ''' </summary>
    Private Sub Progress_Load(sender As Object, e As EventArgs) Handles MyBase.Load


    End Sub
End Class
