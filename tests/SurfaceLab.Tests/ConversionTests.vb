Imports System.Reflection

''' <summary>
''' Converts databases built by ResultsDb.Create and checks the CSV, HTML and image files that the
''' conversion writes into the database's folder.
''' </summary>
Public Class ConversionTests
    Private Shared Function Convert(db As String) As String
        ' Call is needed to invoke a method on a newly constructed object as a statement.
        Call New SurfaceLab.Form1().convertDB(db)
        ' Every output file is written beside the database, so callers read the results from this
        ' folder.
        Return Path.GetDirectoryName(db)
    End Function

    Private Shared Function Lines(folder As String, name As String) As String()
        Return File.ReadAllLines(Path.Combine(folder, name))
    End Function

    ' The value under a header name on one line of a CSV file.
    Private Shared Function Field(csv As String(), line As Integer, name As String) As String
        Return csv(line).Split(","c)(Array.IndexOf(csv(0).Split(","c), name))
    End Function

    Private Shared Function Png() As Byte()
        ' A blank 4 by 3 bitmap encoded as PNG; the size check in ImagesAreWrittenAndLinked proves
        ' the blob was written out unscaled.
        Using image As New Bitmap(4, 3), stream As New MemoryStream()
            image.Save(stream, Imaging.ImageFormat.Png)
            Return stream.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub ConvertResultsWritesOneCsvLinePerRow()
        Dim db = Path.Combine(NewFolder(), "results.db")
        ResultsDb.Create(db, {}, Row(), Row(), Row())

        Dim folder = Convert(db)

        Dim results = Lines(folder, "results.csv")
        ' Three rows give four lines: the header, then one line per row.
        Assert.Equal(4, results.Length)
        Assert.StartsWith("user2,note; 2,42.5,", results(3))
        ' reg_results.csv gets the same header-plus-three-rows shape as results.csv.
        Assert.Equal(4, Lines(folder, "reg_results.csv").Length)
        Assert.True(File.Exists(Path.Combine(folder, "results.html")))
    End Sub

    <Fact>
    Public Sub DroppedDatabasesAreEachConverted()
        ' Both databases are named results.db but live in separate folders, so each conversion
        ' writes its own results.csv, and the row counts of 1 and 2 tell them apart.
        Dim dbs = {Path.Combine(NewFolder(), "results.db"), Path.Combine(NewFolder(), "results.db")}
        ResultsDb.Create(dbs(0), {}, Row())
        ResultsDb.Create(dbs(1), {}, Row(), Row())
        ' The drop carries both paths as FileDrop data, the way Explorer passes dragged files.
        Dim drop As New DragEventArgs(New DataObject(DataFormats.FileDrop, dbs), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)

        Dim form As New SurfaceLab.Form1()
        ' Click cannot be used here, because this handler needs the drag arguments rather than
        ' EventArgs.Empty.
        form.GetType().GetMethod("Form1_DragDrop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, drop})

        Assert.Equal(2, Lines(Path.GetDirectoryName(dbs(0)), "results.csv").Length)
        ' Two rows give three lines, so the second file was converted from its own database.
        Assert.Equal(3, Lines(Path.GetDirectoryName(dbs(1)), "results.csv").Length)
    End Sub

    <Fact>
    Public Sub ConvertLogWritesEveryEntry()
        Dim log = Path.Combine(NewFolder(), "log.db")
        Using connection As New Data.SQLite.SQLiteConnection("Data Source=" & log & ";")
            connection.Open()
            Using command = connection.CreateCommand()
                ' The log database is built directly, with table1 holding three entries in
                ' insertion order.
                command.CommandText = "CREATE TABLE table1 (username, timestamp, action); INSERT INTO table1 VALUES ('ann', '09:00', 'login'), ('bob', '09:05', 'measure'), ('ann', '09:10', 'logout')"
                command.ExecuteNonQuery()
            End Using
        End Using
        ' The single reply is the path typed into the handler's file dialog.
        Using answers As New DialogAnswers(log)
            Click(New SurfaceLab.Form1(), "convertLogExcelButton_Click")
        End Using

        ' Only the header keeps ", " between names; data lines are joined with bare commas, in
        ' table order.
        Assert.Equal({"username, timestamp, action", "ann,09:00,login", "bob,09:05,measure", "ann,09:10,logout"}, Lines(Path.GetDirectoryName(log), "log.csv"))
    End Sub

    ' results_N.db goes on into N+1, N+2... while they exist, in any listing order; results_0.db
    ' converts alone.
    <Fact>
    Public Sub NumberedDatabasesChainUpwardFromTheChosenOne()
        Dim folder = NewFolder()
        ' The databases are created out of numeric order and there is no results_6, so the chain
        ' from 3 must stop at 5 and leave 7 out.
        For Each n In {3, 5, 4, 7}
            ResultsDb.Create(Path.Combine(folder, "results_" & n & ".db"), {}, Row("username", "u" & n))
        Next
        Dim results = Lines(Convert(Path.Combine(folder, "results_3.db")), "results.csv")
        ' Skip(1) drops the header, leaving the username field of each converted row.
        Assert.Equal({"u3", "u4", "u5"}, results.Skip(1).Select(Function(l) l.Split(","c)(0)))

        folder = NewFolder()
        ResultsDb.Create(Path.Combine(folder, "results_0.db"), {}, Row())
        ResultsDb.Create(Path.Combine(folder, "results_1.db"), {}, Row())
        ' Header plus one row: starting from results_0 does not pull in results_1, though it
        ' exists.
        Assert.Equal(2, Lines(Convert(Path.Combine(folder, "results_0.db")), "results.csv").Length)
    End Sub

    ' Raw peel-ply rows are skipped; Present and Absent rows go to results_peelply.csv only, grouped
    ' by part in the order of the part numbers as text, with their images in images_peelply\.
    <Fact>
    Public Sub PeelPlyRowsGoToTheirOwnFileByPart()
        ' Extra columns the peel-ply rows need in the table, beyond those ResultsDb.Create always
        ' makes.
        Dim columns = {"peelPlyMode", "peelPlyPartNumber", "peelPlyPartSessionNumber", "peelPlySessionImageNumber",
            "peelPlyPresentUpperLimit", "peelPlyPresentLowerLimit", "peelPlyAbsentUpperLimit", "peelPlyAbsentLowerLimit",
            "peelPlyOverrideReason", "peelPlyIDImage"}
        ' Every peel row has the same limits, and an override reason with a comma in it.
        Dim peel = Function(mode As String, part As String, session As String, image As String) Row("peelPlyMode", mode,
            "peelPlyPartNumber", part, "peelPlyPartSessionNumber", session, "peelPlySessionImageNumber", image,
            "peelPlyPresentUpperLimit", "60", "peelPlyPresentLowerLimit", "40", "peelPlyAbsentUpperLimit", "30",
            "peelPlyAbsentLowerLimit", "10", "peelPlyOverrideReason", "none, really")
        Dim present9 = peel("Present", "9", "1", "1")
        ' Only this row carries images, so the image links and files checked below can come only
        ' from it.
        present9("peelPlyIDImage") = Png()
        present9("resultimage") = Png()
        Dim db = Path.Combine(NewFolder(), "results.db")
        ' Five rows: Off, which counts as an ordinary row, then Raw, which is skipped, then three
        ' Present or Absent rows.
        ResultsDb.Create(db, columns, peel("Off", "", "", ""), peel("Raw", "9", "1", "0"), present9,
                         peel("Absent", "10", "1", "2"), peel("Present", "10", "2", "1"))

        Dim folder = Convert(db)

        ' Header plus the Off row only; the peel-ply rows stay out of results.csv.
        Assert.Equal(2, Lines(folder, "results.csv").Length)
        Dim peelPly = Lines(folder, "results_peelply.csv")
        ' Header plus the three Present and Absent rows; the Raw row is gone.
        Assert.Equal(4, peelPly.Length)
        Assert.StartsWith("10,1,2,Absent,PASS,user3,", peelPly(1))
        ' Part "10" comes before part "9" because the text "10" sorts ahead of "9"; within part
        ' 10, session 1 comes before session 2.
        Assert.StartsWith("10,2,1,Present,", peelPly(2))
        Assert.StartsWith("9,1,1,Present,", peelPly(3))
        ' The comma in the override reason is now a semicolon, and both images are linked by paths
        ' relative to the CSV, inside images_peelply.
        Assert.Contains(",none; really,note; 2,=HYPERLINK(""images_peelply\2026-12-15 10_00_02 idimage.png""),=HYPERLINK(""images_peelply\2026-12-15 10_00_02 resultimage.png""),", peelPly(3))
        Assert.True(File.Exists(Path.Combine(folder, "images_peelply", "2026-12-15 10_00_02 idimage.png")))
    End Sub

    ' Product averages stand on each product's last row, the batch average on the batch's last row;
    ' a completed batch adds a line to completed_processes.csv with each product's average; a
    ' #FieldData# reference fills the field columns.
    <Fact>
    Public Sub BatchesReportAveragesOnTheirLastRows()
        ' All rows share one reference holding #FieldData# JSON, a batch average of 42.123 and a
        ' standard deviation of 1.234; the product, the measurement, the two pass/fail values and
        ' the product average change from row to row.
        Dim batch = Function(product As Integer, measurement As Integer, productResult As String, batchResult As String, productAvg As Double)
                        Return Row("batchReference", "#FieldData#{""Field1.Name"":""Lot"",""Field1.Data"":""L-7"",""BatchGroupData.Name"":""Wing""}",
                            "batchPassFail", batchResult, "batchProductPassFail", productResult, "batchAvg", 42.123, "batchStdDev", 1.234,
                            "batchProductAvg", productAvg, "batchProductStdDev", 0.25, "batchCurrentProduct", product,
                            "batchCurrentMeasurement", measurement, "batchNumberOfProducts", 2, "batchMeasurementsPerProduct", 2,
                            "batchUpperLimit", 50, "batchLowerLimit", 30, "batchStdDevLimit", 5,
                            "batchNumberOfSurfactantDet", 0, "batchNumberOfSurfactantDetAllowed", 1)
                    End Function
        Dim db = Path.Combine(NewFolder(), "results.db")
        ' Two products with two measurements each. The product result is set only on each
        ' product's second measurement, and the batch result only on the last row.
        ResultsDb.Create(db, {"batchReference", "batchPassFail", "batchProductPassFail", "batchAvg", "batchStdDev",
            "batchProductAvg", "batchProductStdDev", "batchCurrentProduct", "batchCurrentMeasurement", "batchNumberOfProducts",
            "batchMeasurementsPerProduct", "batchUpperLimit", "batchLowerLimit", "batchStdDevLimit",
            "batchNumberOfSurfactantDet", "batchNumberOfSurfactantDetAllowed"},
            batch(1, 1, "", "", 40), batch(1, 2, "PASS", "", 41.5), batch(2, 1, "", "", 40), batch(2, 2, "PASS", "PASS", 43.456))

        Dim folder = Convert(db)

        Dim results = Lines(folder, "results.csv")
        ' Product averages appear only on rows 2 and 4, rounded to two places: 41.5 stays 41.5 and
        ' 43.456 becomes 43.46.
        Assert.Equal({"", "41.5", "", "43.46"}, Enumerable.Range(1, 4).Select(Function(i) Field(results, i, "processProductAvg")))
        ' The batch average sits only on the batch's last row, where 42.123 is rounded to 42.12.
        Assert.Equal({"", "", "", "42.12"}, Enumerable.Range(1, 4).Select(Function(i) Field(results, i, "processAvg")))
        ' Instead of the raw #FieldData# text, the reference column shows Field1.Data (L-7),
        ' ProductName shows BatchGroupData.Name, and the field columns carry Field1's name and
        ' data.
        Assert.Equal({"L-7", "Wing", "Lot", "L-7"}, {"processReference", "ProductName", "Field1Name", "Field1Data"}.Select(Function(name) Field(results, 4, name)))
        Dim completed = Lines(folder, "completed_processes.csv")
        ' One completed batch gives the header plus one line.
        Assert.Equal(2, completed.Length)
        Assert.EndsWith(",productAvg1,productStdDev1,productAvg2,productStdDev2", completed(0))
        ' The batch standard deviation 1.234 is rounded to 1.23, followed by 2 products and 2
        ' measurements per product.
        Assert.StartsWith("user3,2026-12-15 10:00:03,profile3,L-7,PASS,42.12,1.23,2,2,", completed(1))
        ' The products' averages and standard deviations, in product order and rounded as in
        ' results.csv.
        Assert.EndsWith(",41.5,0.25,43.46,0.25", completed(1))
    End Sub

    ' reg_results.csv has the Dyne columns only when some row has a Dynes value.
    <Fact>
    Public Sub DyneColumnsOnlyWithDyneResults()
        Dim withDynes = Path.Combine(NewFolder(), "results.db")
        ' Dynes is stored with a decimal comma, "30,5"; the comparison below expects a decimal
        ' point, "30.5".
        ResultsDb.Create(withDynes, {"Dynes", "mindyne", "maxdyne"}, Row("Dynes", "30,5", "mindyne", "28", "maxdyne", "32"))
        Dim reg = Lines(Convert(withDynes), "reg_results.csv")
        Assert.Equal({"30.5", "28", "32"}, {"Dyne", "mindyne", "maxdyne"}.Select(Function(name) Field(reg, 1, name)))

        Dim without = Path.Combine(NewFolder(), "results.db")
        ResultsDb.Create(without, {}, Row())
        ' With no Dynes value in any row, the header has no Dyne column at all.
        Assert.DoesNotContain("Dyne", Lines(Convert(without), "reg_results.csv")(0))
    End Sub

    ' Each image blob becomes a PNG in images\, linked from the CSV files and shown in results.html.
    <Fact>
    Public Sub ImagesAreWrittenAndLinked()
        Dim db = Path.Combine(NewFolder(), "results.db")
        ' One row with two image blobs: the result image and the drop image.
        ResultsDb.Create(db, {}, Row("resultimage", Png(), "dropimage", Png()))

        Dim folder = Convert(db)

        ' The image file is named after the row's time, with ':' turned into '_', followed by the
        ' column name.
        Dim resultImage = Path.Combine(folder, "images", "2026-12-15 10_00_00 resultimage.png")
        Using saved = Image.FromFile(resultImage)
            Assert.Equal(New Size(4, 3), saved.Size)
        End Using
        Assert.True(File.Exists(Path.Combine(folder, "images", "2026-12-15 10_00_00 dropimage.png")))
        ' results.html points at the image through a path relative to its own folder.
        Assert.Contains("src=""images\2026-12-15 10_00_00 resultimage.png""", File.ReadAllText(Path.Combine(folder, "results.html")))
        ' In the CSV, the drop image is a spreadsheet HYPERLINK formula on the row's line.
        Assert.Contains("=HYPERLINK(""images\2026-12-15 10_00_00 dropimage.png"")", Lines(folder, "reg_results.csv")(1))
    End Sub
End Class
