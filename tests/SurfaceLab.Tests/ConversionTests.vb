Public Class ConversionTests
    <Fact>
    Public Sub ConvertResultsWritesOneCsvLinePerRow()
        Dim folder = NewFolder()
        Dim db = Path.Combine(folder, "results.db")
        ResultsDb.Create(db, {}, Row(), Row(), Row())

        Call New SurfaceLab.Form1().convertDB(db)

        Dim lines = File.ReadAllLines(Path.Combine(folder, "results.csv"))
        Assert.Equal(4, lines.Length)
        Assert.StartsWith("user2,note; 2,42.5,", lines(3))
        Assert.True(File.Exists(Path.Combine(folder, "reg_results.csv")))
        Assert.True(File.Exists(Path.Combine(folder, "results.html")))
    End Sub
End Class
