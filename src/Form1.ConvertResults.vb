' Turns one SQLite results database, plus any consecutively numbered results_N.db files beside it,
' into reports in the same folder. results.csv carries the full column set, reg_results.csv a
' reduced set, results.html a table with thumbnails, results_peelply.csv the peel ply inspections
' and completed_processes.csv one line per finished batch. Stored image blobs are saved as PNG
' files under images or images_peelply and linked from the reports by relative path. convertDB
' first builds the list of databases, then makes counting passes over them, then reads the rows
' one at a time while a progress form is shown. HtmlText encodes values placed into the HTML.
Imports System.Data.SQLite
Imports System.Collections.Generic
Imports System.Web.Script.Serialization
Imports System.IO
Imports PortableDevices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes the path of the first database. The databases are opened in turn on one shared
    ''' connection, in list order, so rows from later files follow earlier ones in every report. Any
    ''' database that fails to open makes the method return at once from whichever pass it is in.
    ''' </summary>
    Public Sub convertDB(strfilename As String)
        Console.WriteLine("convertDB strfilename: " + strfilename)
        ' SQLite and the image files take the path as it is, so it is written with this system's separator.
        strfilename = strfilename.Replace("\"c, Path.DirectorySeparatorChar)

        ' Keeps the trailing separator: "C:\data\results_3.db" gives "C:\data\". Every output path
        ' is built by appending to it.
        Dim dirpath As String = strfilename.Substring(0, strfilename.LastIndexOf(Path.DirectorySeparatorChar) + 1)
        Console.WriteLine("convertDB dirpath: " + dirpath)

        'find subsequent database files and add to list
        Dim resultDBlist As New List(Of String)
        resultDBlist.Add(strfilename)
        Console.WriteLine("resultDBlist added initial: " + strfilename)

        Dim currentInc As Integer = -1
        ' Only the file name is parsed for the sequence number: "results_3.db" trims to "3", and
        ' "results_3_b.db" trims to "3_b", which the cut at the first underscore reduces to "3".
        Dim prettyFileName As String = strfilename.Substring(strfilename.LastIndexOf(Path.DirectorySeparatorChar) + 1)
        Try
            Dim firstTrimInc As String = prettyFileName.Replace("results_", "").Replace(".db", "")

            Console.WriteLine("firstTrimInc: " + firstTrimInc)
            Dim secondTrimInc As String = firstTrimInc

            If secondTrimInc.Contains("_") Then
                secondTrimInc = secondTrimInc.Substring(0, secondTrimInc.IndexOf("_"))
            End If
            Console.WriteLine("secondTrimInc: " + secondTrimInc)

            ' Assigning the text to the Integer converts it. A name such as "results.db" leaves
            ' "results", the conversion throws, and currentInc stays -1, so no further files are
            ' searched.
            currentInc = secondTrimInc
        Catch ex As Exception
            Console.WriteLine("unable to parse results_#.db")
        End Try


        ' Chaining needs an underscore somewhere in the path and a parsed number above zero, so
        ' "results_0.db" is converted alone. Each pass of the While loop scans the whole folder
        ' listing and takes the file whose number is exactly one more than the last one taken. It
        ' repeats until a pass adds nothing. With results_3, results_4, results_5 and results_7
        ' present, starting at results_3 gives 3, 4, 5: results_7 is not reached because 6 is
        ' missing.
        If (strfilename.Contains("_") And currentInc > 0) Then
            Dim d As New DirectoryInfo(dirpath)
            Dim Files As FileInfo() = d.GetFiles("*.db")

            Dim fileAdded As Boolean = True
            While fileAdded
                fileAdded = False
                For Each file As FileInfo In Files
                    Console.WriteLine("File Name: {0}", file.Name)
                    Console.WriteLine("File Full Name: {0}", file.FullName)
                    If file.FullName = strfilename Then
                        Console.WriteLine("skipping current starting file.")
                    Else

                        Dim nextcurrentInc As Integer = -1
                        Try
                            Dim firstTrim As String = file.Name.Replace("results_", "").Replace(".db", "")

                            Console.WriteLine("firstTrim: " + firstTrim)
                            Dim secondTrim As String = firstTrim

                            If secondTrim.Contains("_") Then
                                secondTrim = secondTrim.Substring(0, secondTrim.IndexOf("_"))
                            End If
                            Console.WriteLine("secondTrim: " + secondTrim)

                            nextcurrentInc = secondTrim
                        Catch ex As Exception
                            Console.WriteLine("unable to parse currentInc results_#.db")
                        End Try

                        Console.WriteLine("currentInc : " & nextcurrentInc)

                        ' Only names beginning with results_ qualify, even though the trim above
                        ' removes that prefix anywhere in the name. Once a file is added
                        ' currentInc moves on, so a second file parsing to the same number no
                        ' longer matches.
                        If (file.Name.StartsWith("results_") And nextcurrentInc = currentInc + 1) Then
                            Console.WriteLine("resultDBlist adding: " + file.FullName)
                            resultDBlist.Add(file.FullName)
                            currentInc = nextcurrentInc
                            fileAdded = True
                        Else
                            Console.WriteLine("not adding: " + file.Name)
                        End If
                    End If
                Next
            End While


        Else
            Console.WriteLine("no _: " + strfilename)

        End If


        ' The reports go into the folder of the first database and the images into an images
        ' subfolder of it. CreateDirectory does nothing for folders that already exist.
        Dim destFilePath As String = dirpath + "results.html"
        Dim destFileImagesPath As String = dirpath + "images" + Path.DirectorySeparatorChar
        System.IO.Directory.CreateDirectory(dirpath)
        System.IO.Directory.CreateDirectory(destFileImagesPath)


        Dim numberOfResults As Integer = 0
        Dim peelPlyRows As Integer = 0
        Dim peelPlyRowsRaw As Integer = 0


        Dim peelPlyImagesPath As String = ""

        ' One connection object serves every pass. The loops set its connection string to the next
        ' database path and close it before moving on.
        Dim SQLconnect As New SQLite.SQLiteConnection()

        ' First pass: totals the rows of all databases for the progress bar maximum. It also
        ' counts peel ply results, so later passes know whether the peel ply folder, writer and
        ' part list are needed.
        For Each resultDBFile As String In resultDBlist
            Console.WriteLine("resultDBlist entry: " + resultDBFile)
            SQLconnect.ConnectionString = "Data Source=" + resultDBFile + ";"

            Try
                SQLconnect.Open()
            Catch
                Console.WriteLine("SQLconnect.Open() exception caught")
                Exit Sub
            End Try

            Using SQLcommand As SQLiteCommand = SQLconnect.CreateCommand
                SQLcommand.CommandText = "SELECT COUNT(*) FROM table1"
                numberOfResults += Convert.ToInt32(SQLcommand.ExecuteScalar())
                Console.WriteLine("rows: " & numberOfResults)
            End Using

            ' A table without a peelPlyMode column makes this query throw, and the handler then
            ' sets the count to zero.
            Try
                Using SQLcommand As SQLiteCommand = SQLconnect.CreateCommand
                    SQLcommand.CommandText = "SELECT COUNT(*) FROM table1 where peelPlyMode = 'Present' OR peelPlyMode = 'Absent' "
                    peelPlyRows += Convert.ToInt32(SQLcommand.ExecuteScalar())
                End Using
                Console.WriteLine("peelPlyRows: " & peelPlyRows)
            Catch e2 As Exception
                Console.WriteLine("exception reading peelplymode setting count to zero")
                peelPlyRows = 0
            End Try

            ' The peel ply folder is created as soon as the running count is positive, and raw
            ' peel ply results are counted only from then on.
            If peelPlyRows > 0 Then
                Console.WriteLine("had peel ply absent or present results, making directory")
                peelPlyImagesPath = dirpath + "images_peelply" + Path.DirectorySeparatorChar
                System.IO.Directory.CreateDirectory(peelPlyImagesPath)
                Using SQLcommand As SQLiteCommand = SQLconnect.CreateCommand
                    SQLcommand.CommandText = "SELECT COUNT(*) FROM table1 where peelPlyMode = 'Raw' "
                    peelPlyRowsRaw += Convert.ToInt32(SQLcommand.ExecuteScalar())
                End Using
            End If
            Console.WriteLine("peelPlyRowsRaw: " & peelPlyRowsRaw)

            SQLconnect.Close()

        Next


        ' The progress form appears only after the counting passes and is hidden after the HTML
        ' file is closed.
        Progress.Show()

        Dim resultCSVfile As String = dirpath + "\results.csv"
        Dim outCSV As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(resultCSVfile, False)

        Dim resultRegCSVfile As String = dirpath + "\reg_results.csv"
        Dim outCSVreg As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(resultRegCSVfile, False)

        Dim resultHtmlFile As String = dirpath + "\results.html"
        Dim outHtml As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(resultHtmlFile, False)

        ' Finished-batch lines are held in memory for two reasons. completed_processes.csv is
        ' created only when at least one batch finished, and its header needs the largest product
        ' count, which is known only after all rows are read.
        Dim outCSVBatchCompleted As New List(Of String)

        Dim outCSVBatchCompletedFile As String = dirpath + "\completed_processes.csv"

        ' Maps each peel ply part number to the CSV lines gathered for it. The lines are written
        ' at the end in sorted part-number order, so the peel ply report is grouped by part
        ' instead of following database order.
        Dim outCSVpeelplyMEAS As New Dictionary(Of String, String)
        Dim outCSVpeelplyParts As New List(Of String)
        Dim resultCSV_peelplyFile As String = dirpath + "\results_peelply.csv"

        Dim outCSV_peelply As IO.StreamWriter = Nothing
        If peelPlyRows > 0 Then
            outCSV_peelply = My.Computer.FileSystem.OpenTextFileWriter(resultCSV_peelplyFile, False)

            Dim header_peelply As String = "Part number,Session number,Inspection number,Inspection type,Result,username,Profile,Timestamp,Inspection raw value,PPP low value,PPP High value,PPA low value,PPA High value,Override explanation,Note,Session Id Image,Result Image,Processed Image,Substrate Image"
            outCSV_peelply.WriteLine(header_peelply)

            ' Second pass, peel ply only: seeds the dictionary with the distinct part numbers of
            ' every database, so the later += on a part's entry finds its key. The ContainsKey
            ' guard keeps a part that appears in several databases from being added twice.
            For Each resultDBFile As String In resultDBlist
                SQLconnect.ConnectionString = "Data Source=" + resultDBFile + ";"

                Try
                    SQLconnect.Open()
                Catch
                    Console.WriteLine("SQLconnect.Open() exception caught")
                    Exit Sub
                End Try

                Using SQLcommand As SQLiteCommand = SQLconnect.CreateCommand
                    SQLcommand.CommandText = "SELECT DISTINCT peelPlyPartNumber FROM table1 "
                    Dim SQLreader As SQLiteDataReader = SQLcommand.ExecuteReader()
                    While (SQLreader.Read())
                        Console.WriteLine("adding part number:" & SQLreader("peelPlyPartNumber"))

                        outCSVpeelplyParts.Add(SQLreader("peelPlyPartNumber"))
                        If Not outCSVpeelplyMEAS.ContainsKey(SQLreader("peelPlyPartNumber")) Then
                            outCSVpeelplyMEAS.Add(SQLreader("peelPlyPartNumber"), "")
                        End If
                    End While
                End Using

                SQLconnect.Close()
            Next


        End If


        ' Per-product averages and standard deviations of the batch being read. They are collected
        ' from rows that end a product and emptied when the batch ends. maxNumOfProducts records
        ' the longest such list, which sets how many product column pairs completed_processes.csv
        ' gets.
        Dim outCSVBatchProductAvgs As New List(Of String)
        Dim outCSVBatchProductStdDevs As New List(Of String)
        Dim maxNumOfProducts As Integer = 0

        ' Twelve field name and data columns, shared by the results.csv and
        ' completed_processes.csv headers. The matching row values come from dataCSVColVal further
        ' down.
        Dim dataCSVColHead As String = "ProductName,MeasurementName,Field1Name,Field1Data,Field2Name,Field2Data,Field3Name,Field3Data,Field4Name,Field4Data,Field5Name,Field5Data"

        outCSV.WriteLine("username," +
            "Drop Note," +
            "ContactAngle," +
            "Dyne," +
            "mindyne," +
            "maxdyne," +
            "profile," +
            "minangle," +
            "maxangle," +
            "droparea," +
            "passorfail," +
            "acceptedorrejected," +
            "timestamp," +
            "dropnumber," +
            "opticalcal," +
            "diamcorrectB," +
            "illumination," +
            "pressure," +
            "numberofdroplets," +
            "valveSpikeTime," +
            "valveOpenTime," +
            "valvePeriod," +
            "cartridgeserial," +
            "weightcal," +
            "blurPasses," +
            "blurRadius," +
            "nManualDropCenterXpercent," +
            "nManualDropCenterYpercent," +
            "nPass2FarMultiplier," +
            "nPass2NearMultiplier," +
            "nPass3FarMultiplier," +
            "nPass3NearMultiplier," +
            "nMaxDropRadiusPercent," +
            "nMinDropRadiusPercent," +
            "autodropcenter," +
            "perimeter," +
            "compactness," +
            "exposure," +
            "resultimage," +
            "subtractimage," +
            "subtractanalysis," +
            "resultanalysis," +
            "dropimage," +
            "substrateimage," +
            "processReference," +
            "processPassFail," +
            "processProductPassFail," +
            "processAvg," +
            "processStdDev," +
            "processProductAvg," +
            "processProductStdDev," +
            "processCurrentProduct," +
            "processCurrentMeasurement," +
            "processNumberOfProducts," +
            "processMeasurementsPerProduct," +
            "processUpperLimit," +
            "processLowerLimit," +
            "processStdDevLimit," +
            "processNumberOfWettingFailures," +
            "processNumberOfWettingFailuresAllowed," +
            dataCSVColHead +
            ",DynamicEnable" +
            ",DynamicWidthFilter" +
            ",DynamicLengthFilter" +
            ",DynamicCenterMin" +
            ",DynamicCenterMax" +
            ",DynamicCenterMergeAll" +
            ",DynamicCenterMergeDistance" +
            ",DynamicPass1MinSize" +
            ",DynamicPass1NoCenterSize" +
            ",DynamicCenterBlurSize" +
            ",nPass1FarMultiplier" +
            ",nPass1NearMultiplier" +
            ",DynamicInvertFinding" +
            ",WettingImagesTotal" +
            ",WettingImageNumber" +
            ",WettingMsSinceFirst" +
            ",WettingDelta" +
            ",WettingPassOrFail" +
            ",WettingDeltaTolerance" +
            ",Stability" +
            ",UnitSerialNumber" +
            ",TempCorrection" +
            ",PressureResponse" +
            ",result_odometer" +
            ",type" +
            ",warnLimit")

        ' Third pass: the reduced CSV gets Dyne columns only if some database holds a non-null
        ' Dynes value. A query failure anywhere, such as a table without that column, sets the
        ' flag false for all databases.
        Dim hadDyneResult As Boolean = False
        Try
            For Each resultDBFile As String In resultDBlist
                SQLconnect.ConnectionString = "Data Source=" + resultDBFile + ";"

                Try
                    SQLconnect.Open()
                Catch
                    Console.WriteLine("SQLconnect.Open() exception caught")
                    Exit Sub
                End Try

                Using SQLcommand As SQLiteCommand = SQLconnect.CreateCommand
                    SQLcommand.CommandText = "Select Count(*) FROM table1 where Dynes IS NOT NULL "
                    Dim dynesResult As Integer = Convert.ToInt32(SQLcommand.ExecuteScalar())
                    If dynesResult > 0 Then
                        hadDyneResult = True
                        Console.WriteLine("hadDyneResult = True")
                    Else
                        Console.WriteLine("hadDyneResult = False")
                    End If
                End Using

                SQLconnect.Close()
            Next
        Catch ex As Exception
            Console.WriteLine("exception reading Dynes count, hadDyneResult = False")
            hadDyneResult = False
            SQLconnect.Close()
        End Try


        ' The line written for each result near the end checks the same flag, so its column count
        ' matches whichever header is chosen here.
        If hadDyneResult Then
            outCSVreg.WriteLine("username," +
                    "Drop Note," +
                    "ContactAngle," +
                    "profile," +
                  "minangle," +
                  "maxangle," +
            "Dyne," +
          "mindyne," +
          "maxdyne," +
                    "passorfail," +
                    "acceptedorrejected," +
                    "timestamp," +
                    "dropnumber," +
                    "cartridgeserial," +
                  "WettingImageNumber," +
                  "WettingDelta," +
                  "WettingPassOrFail," +
                    "type," +
                    "warnLimit," +
                    "resultimage," +
                    "subtractimage," +
                    "subtractanalysis," +
                    "resultanalysis," +
                    "dropimage," +
                    "substrateimage")
        Else
            outCSVreg.WriteLine("username," +
                    "Drop Note," +
                    "ContactAngle," +
                    "profile," +
                  "minangle," +
                  "maxangle," +
                    "passorfail," +
                    "acceptedorrejected," +
                    "timestamp," +
                    "dropnumber," +
                    "cartridgeserial," +
                  "WettingImageNumber," +
                  "WettingDelta," +
                  "WettingPassOrFail," +
                    "type," +
                    "warnLimit," +
                    "resultimage," +
                    "subtractimage," +
                    "subtractanalysis," +
                    "resultanalysis," +
                    "dropimage," +
                    "substrateimage")

        End If

        outHtml.WriteLine("<!DOCTYPE html>")
        outHtml.WriteLine("<html>")
        outHtml.WriteLine("<head>")
        outHtml.WriteLine("<style>")
        outHtml.WriteLine("table, th, td {")
        outHtml.WriteLine("    border: 1px solid black;")
        outHtml.WriteLine("    border-collapse: collapse;")
        outHtml.WriteLine("}")
        outHtml.WriteLine("</style>")
        outHtml.WriteLine("</head>")
        outHtml.WriteLine("<body>")
        outHtml.WriteLine("<table style=""width:100%"">")

        ' The header row lists fifteen cells, matching the fifteen cells written for each result
        ' that is not peel ply.
        outHtml.WriteLine("<tr>")
        outHtml.WriteLine("<td>row</td>")
        outHtml.WriteLine("<td>dropnumber</td>")
        outHtml.WriteLine("<td>cartridge</td>")
        outHtml.WriteLine("<td>user</td>")
        outHtml.WriteLine("<td>timestamp</td>")
        outHtml.WriteLine("<td>pressure</td>")
        outHtml.WriteLine("<td>ContactAngle</td>")
        outHtml.WriteLine("<td>Dyne</td>")
        outHtml.WriteLine("<td>profile</td>")
        outHtml.WriteLine("<td>passorfail</td>")
        outHtml.WriteLine("<td>acceptedorrejected</td>")
        outHtml.WriteLine("<td>resultimage</td>")
        outHtml.WriteLine("<td>subtractimage</td>")
        outHtml.WriteLine("<td>subtractanalysis</td>")
        outHtml.WriteLine("<td>resultanalysis</td>")


        ' The maximum counts every row of every database, raw peel ply rows included. The counter
        ' below also advances for rows that are skipped, so the bar reaches the maximum at the
        ' end.
        Progress.ProgressBar1.Minimum = 0
        Progress.ProgressBar1.Maximum = numberOfResults
        Dim progressConvertedCount As Integer = 0


        For Each resultDBFile As String In resultDBlist
            SQLconnect.ConnectionString = "Data Source=" + resultDBFile + ";"


            Try
                SQLconnect.Open()
            Catch
                Console.WriteLine("SQLconnect.Open() process exception caught")
                Exit Sub
            End Try

            ' One command per database is re-run with a new OFFSET for each row.
            Dim SQLcommand As SQLiteCommand = SQLconnect.CreateCommand()

            ' This database's row count bounds both the row loop and the look-ahead searches for
            ' the next measurement or product.
            Dim numberOfResultsInCurrentDB As Integer = 0
            Using SQLcountCommand As SQLiteCommand = SQLconnect.CreateCommand
                SQLcountCommand.CommandText = "SELECT COUNT(*) FROM table1"
                numberOfResultsInCurrentDB = Convert.ToInt32(SQLcountCommand.ExecuteScalar())
                Console.WriteLine("currentDBrows: " & numberOfResultsInCurrentDB)
            End Using

            ' Wetting-sequence state is kept per database: the substrate image of image 1 is
            ' stored here and reused for the later images of the same sequence.
            Dim lastSurfImageEnable As Boolean = False
            Dim substrateimage As Image
            For CSVrowNum = 0 To numberOfResultsInCurrentDB - 1

                progressConvertedCount += 1
                Dim numberOfRows As Integer = numberOfResultsInCurrentDB

                Progress.Label1.Text = "Converting result " & progressConvertedCount & " of " & numberOfResults
                Progress.Label1.Refresh()
                Dim destinationStrShort As String

                ' Same folder as dirpath, shown on the progress form.
                destinationStrShort = strfilename.Substring(0, strfilename.LastIndexOf(Path.DirectorySeparatorChar) + 1)

                Progress.destinationLabel.Text = "Destination: " + destinationStrShort
                Progress.destinationLabel.Refresh()

                Progress.ProgressBar1.Value = progressConvertedCount


                ' Rows are fetched one at a time by position. No ORDER BY is given, so positions
                ' follow the order in which SQLite returns the table, and the look-ahead searches
                ' below rely on that same order.
                SQLcommand.CommandText = "SELECT * FROM table1 " & "LIMIT 1 OFFSET " & CSVrowNum

                Dim SQLreader As SQLiteDataReader = SQLcommand.ExecuteReader()
                While (SQLreader.Read())

                    Dim peelPlyMode As String = ""
                    ' peelPlyMode is read only when some database had peel ply rows, since other
                    ' tables may lack the column. Otherwise it stays empty and the row is treated
                    ' as a normal result.
                    If peelPlyRows > 0 Then
                        peelPlyMode = SQLreader("peelPlyMode")
                    End If

                    ' Raw peel ply results are left out of every report. Continue While goes back
                    ' to Read, which finds no second row, so the loop moves on to the next offset.
                    If peelPlyMode.Contains("Raw") Then
                        Console.WriteLine("skipping raw peel ply result:" & CSVrowNum)
                        Continue While
                    End If

                    ' Present and Absent results go only to the peel ply report and use the
                    ' images_peelply folder.
                    Dim isPeelPlyResult As Boolean = peelPlyMode.Contains("Absent") Or peelPlyMode.Contains("Present")

                    Dim resultTimeString As String = SQLreader("timestamp")

                    'note not incremented with next in product or batch because one result to one note
                    Dim dropNoteString As String = SQLreader("persistentNote")
                    ' Commas become semicolons so a note cannot split into extra CSV columns. The
                    ' profile, the override reason and the peel ply note get the same treatment
                    ' below.
                    dropNoteString = dropNoteString.Replace(",", ";")

                    Dim analysisOptions As String = SQLreader("analysisOptions")
                    ' Both | and > separate analysisOptions fields, so the text is normalised to >
                    ' before the split.
                    analysisOptions = analysisOptions.Replace("|", ">")

                    Dim nPass1FarMultiplier As String = ""
                    Dim nPass1NearMultiplier As String = ""
                    Dim nPass2FarMultiplier As String = ""
                    Dim nPass2NearMultiplier As String = ""
                    Dim nPass3FarMultiplier As String = ""
                    Dim nPass3NearMultiplier As String = ""
                    Dim nManualDropCenterXpercent As String = ""
                    Dim nManualDropCenterYpercent As String = ""
                    Dim nMaxDropRadiusPercent As String = ""
                    Dim nMinDropRadiusPercent As String = ""
                    Dim exposure As String = ""
                    Dim blurPasses As String = ""
                    Dim blurRadius As String = ""
                    Dim stability As String = ""
                    Dim productName As String = ""
                    Dim measurementName As String = ""


                    Dim printSplitOptions As String()
                    printSplitOptions = analysisOptions.Split(">"c)
                    ' Fields are taken by fixed position: 0 is the product name, 1 to 13 are
                    ' detection settings, 14 is the measurement name and 17 is stability. A
                    ' shorter list throws at the first missing index. Fields read before it keep
                    ' their values, and the rest stay empty.
                    Try

                        productName = printSplitOptions(0).Replace("SERVICE", "").Replace("LABVIEW", "")
                        nPass1FarMultiplier = printSplitOptions(1)
                        nPass1NearMultiplier = printSplitOptions(2)
                        nPass2FarMultiplier = printSplitOptions(3)
                        nPass2NearMultiplier = printSplitOptions(4)
                        nPass3FarMultiplier = printSplitOptions(5)
                        nPass3NearMultiplier = printSplitOptions(6)
                        nManualDropCenterXpercent = printSplitOptions(7)
                        nManualDropCenterYpercent = printSplitOptions(8)
                        nMaxDropRadiusPercent = printSplitOptions(9)
                        nMinDropRadiusPercent = printSplitOptions(10)
                        exposure = printSplitOptions(11)
                        blurPasses = printSplitOptions(12)
                        blurRadius = printSplitOptions(13)
                        ' "(A)(B)" becomes "A/B": the join between groups turns into a slash and
                        ' the remaining parentheses are dropped.
                        measurementName = printSplitOptions(14).Replace(")(", "/").Replace("(", "").Replace(")", "")
                        ' Only a field of the form "stability(12.5)" is used, giving "12.5". Any
                        ' other content at index 17 is blanked.
                        stability = printSplitOptions(17)
                        If stability.Contains("stability(") Then
                            stability = stability.Replace("stability(", "").Replace(")", "")
                        Else
                            stability = ""
                        End If
                    Catch
                        Console.WriteLine("analysisOptions too short: " & CSVrowNum - 1)
                    End Try


                    ' Each dyne value has its own handler, so a missing or unconvertible value
                    ' leaves only that one empty.
                    Dim dynesString As String = ""
                    Dim mindyneString As String = ""
                    Dim maxdyneString As String = ""

                    Try
                        dynesString = Parse(SQLreader("Dynes"))
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("DyneString exception: " & CSVrowNum - 1)
                    End Try

                    Try
                        mindyneString = SQLreader("mindyne")
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("mindyneString exception: " & CSVrowNum - 1)
                    End Try

                    Try
                        maxdyneString = SQLreader("maxdyne")
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("maxdyneString exception: " & CSVrowNum - 1)
                    End Try

                    ' Assumed true until reading the batch columns fails below.
                    Dim hadBatchProcess As Boolean = True

                    Dim useOCVAnalysis As String = ""
                    Dim edgeWidth As String = ""
                    Dim derivativeLength As String = ""
                    Dim blobMergeRemaining As String = ""
                    Dim blobMinimumDiameter As String = ""
                    Dim blobMaximumDiameter As String = ""
                    Dim blobMergeDistance As String = ""
                    Dim edgeTargetDiameterMinimumFirstPass As String = ""
                    Dim edgeTargetDiameterNoBlobFound As String = ""
                    Dim centerBlurSize As String = ""
                    Dim edgeOuterIgnoreFirstPass As String = ""
                    Dim edgeCenterIgnoreFirstPass As String = ""
                    Dim invertFinding As String = ""

                    Dim wettingTotalNumberOfImagesString As String = ""
                    Dim wettingCurrentImageNumberString As String = ""
                    Dim wettingMillisecondsSinceFirstImageString As String = ""
                    Dim wettingDeltaString As String = ""
                    Dim wettingPassFailString As String = ""
                    Dim wettingDeltaToleranceString As String = ""

                    Dim pressureResponse As String = ""
                    Dim result_odometer As String = ""
                    Dim [type] As String = ""
                    Dim warnLimit As String = ""

                    ' One handler covers the dynamic detection columns. A failure on one leaves it
                    ' and the later ones empty, while the earlier ones keep what was read.
                    Try
                        useOCVAnalysis = SQLreader("useOCVAnalysis")
                        edgeWidth = SQLreader("edgeWidth")
                        derivativeLength = SQLreader("derivativeLength")
                        blobMergeRemaining = SQLreader("blobMergeRemaining")
                        blobMinimumDiameter = SQLreader("blobMinimumDiameter")
                        blobMaximumDiameter = SQLreader("blobMaximumDiameter")
                        blobMergeDistance = SQLreader("blobMergeDistance")
                        edgeTargetDiameterMinimumFirstPass = SQLreader("edgeTargetDiameterMinimumFirstPass")
                        edgeTargetDiameterNoBlobFound = SQLreader("edgeTargetDiameterNoBlobFound")
                        centerBlurSize = SQLreader("centerBlurSize")
                        edgeOuterIgnoreFirstPass = SQLreader("edgeOuterIgnoreFirstPass")
                        edgeCenterIgnoreFirstPass = SQLreader("edgeCenterIgnoreFirstPass")
                        invertFinding = SQLreader("invertFinding")
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("dynamic det sqlread exception: " & CSVrowNum - 1)
                    End Try

                    Try
                        wettingTotalNumberOfImagesString = SQLreader("wettingTotalNumberOfImages")
                        wettingCurrentImageNumberString = SQLreader("wettingCurrentImageNumber")
                        wettingMillisecondsSinceFirstImageString = SQLreader("wettingMillisecondsSinceFirstImage")
                        wettingDeltaString = SQLreader("wettingDelta")
                        wettingPassFailString = SQLreader("wettingPassFail")
                        wettingDeltaToleranceString = SQLreader("wettingDeltaTolerance")
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("surfactant sqlread exception: " & CSVrowNum - 1)
                    End Try

                    ' A total of "0" marks a result without a wetting sequence. The wetting cells
                    ' are blanked so such rows show empty cells rather than zeros.
                    Try
                        If wettingTotalNumberOfImagesString = "0" Then
                            wettingTotalNumberOfImagesString = ""
                            wettingCurrentImageNumberString = ""
                            wettingMillisecondsSinceFirstImageString = ""
                            wettingDeltaString = ""
                            wettingPassFailString = ""
                            wettingDeltaToleranceString = ""
                        End If
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("surfactant blanking exception: " & CSVrowNum - 1)
                        wettingTotalNumberOfImagesString = ""
                        wettingCurrentImageNumberString = ""
                        wettingMillisecondsSinceFirstImageString = ""
                        wettingDeltaString = ""
                        wettingPassFailString = ""
                        wettingDeltaToleranceString = ""
                    End Try

                    Dim wettingFollowingImage As Boolean = False
                    Dim wettingFirstImage As Boolean = False
                    Dim imageTimeString As String = resultTimeString
                    ' Images of a wetting sequence share the result timestamp, so the image number
                    ' is added to the name used for their files: image 2 at 10:20:30 saves as
                    ' "10_20_30 wetting_2 ...png". Image 1 starts a sequence and resets the stored
                    ' substrate state, and higher numbers mark following images. A null number
                    ' makes the conversion throw, which leaves the plain timestamp.
                    Try
                        Dim surfImageNum As Integer = SQLreader("wettingCurrentImageNumber")
                        If surfImageNum > 0 Then
                            imageTimeString = imageTimeString & " wetting_" & surfImageNum
                        End If
                        If surfImageNum > 1 Then
                            wettingFollowingImage = True
                        End If
                        If surfImageNum = 1 Then
                            lastSurfImageEnable = False
                            wettingFirstImage = True
                        End If
                        Console.WriteLine("SURFACTANT IMAGE TS CHANGED TO: " & imageTimeString)
                    Catch ex As Exception
                        Console.WriteLine(" null surfImageNum set exception")
                        Console.WriteLine(ex.Message)
                    End Try

                    ' Null is a four-letter marker for an image that was not written. The link
                    ' code below recognises it by length 4, a length that no real path starting
                    ' with images\ can have.
                    Dim resultImageFile As String = "Null"
                    Dim subtractImageFile As String = "Null"
                    Dim subtractAnalysisFile As String = "Null"
                    Dim resultAnalysisFile As String = "Null"
                    Dim dropImageFile As String = "Null"
                    Dim substrateImageFile As String = "Null"
                    Dim idImageFile As String = "Null"

                    ' The relative folder goes into the CSV and HTML links so they resolve beside
                    ' the reports, and the absolute folder is where the PNG is saved. Both must
                    ' name the same folder.
                    Dim imageRelDir As String = "images\"
                    If isPeelPlyResult Then
                        imageRelDir = "images_peelply\"
                    End If

                    Dim imageDestDir As String = destFileImagesPath
                    If isPeelPlyResult Then
                        imageDestDir = peelPlyImagesPath
                    End If

                    Dim resultImageBlob = SQLreader("resultimage")
                    ' A NULL blob comes back as DBNull, detected here by its type name. An empty
                    ' byte array is skipped as well, so in both cases the file name stays Null.
                    If Not resultImageBlob.GetType().Name.Contains("Null") Then
                        Dim fileBytes() As Byte
                        fileBytes = CType(resultImageBlob, Byte())
                        If fileBytes.Length > 0 Then
                            resultimage2 = BlobToImage(fileBytes)

                            ' Colons in the timestamp are replaced because they cannot appear in a
                            ' Windows file name. The same name is used for both the link and the
                            ' saved file.
                            resultImageFile = imageRelDir + imageTimeString.Replace(":", "_") + " resultimage.png"
                            resultimage2.Save(imageDestDir + imageTimeString.Replace(":", "_") + " resultimage.png", Imaging.ImageFormat.Png)
                        End If
                    End If


                    Dim subtractImageBlob = SQLreader("subtractimage")
                    If Not subtractImageBlob.GetType().Name.Contains("Null") Then
                        Dim fileBytes() As Byte
                        fileBytes = CType(subtractImageBlob, Byte())
                        If fileBytes.Length > 0 Then
                            subtractimage2 = BlobToImage(fileBytes)

                            ' For peel ply the subtract image is saved as the processed image,
                            ' which is the name the peel ply header uses for that column.
                            If isPeelPlyResult Then
                                subtractImageFile = imageRelDir + imageTimeString.Replace(":", "_") + " processedimage.png"
                                subtractimage2.Save(imageDestDir + imageTimeString.Replace(":", "_") + " processedimage.png", Imaging.ImageFormat.Png)
                            Else
                                subtractImageFile = imageRelDir + imageTimeString.Replace(":", "_") + " subtractimage.png"
                                subtractimage2.Save(imageDestDir + imageTimeString.Replace(":", "_") + " subtractimage.png", Imaging.ImageFormat.Png)

                            End If

                        End If
                    End If


                    Dim subtractAnalysisBlob = SQLreader("subtractanalysis")
                    If Not subtractAnalysisBlob.GetType().Name.Contains("Null") Then
                        Dim fileBytes() As Byte
                        fileBytes = CType(subtractAnalysisBlob, Byte())
                        If fileBytes.Length > 0 Then
                            subtractanalysis2 = BlobToImage(fileBytes)

                            subtractAnalysisFile = imageRelDir + imageTimeString.Replace(":", "_") + " subtractanalysis.png"
                            subtractanalysis2.Save(imageDestDir + imageTimeString.Replace(":", "_") + " subtractanalysis.png", Imaging.ImageFormat.Png)
                        End If
                    End If

                    Dim resultAnalysisBlob = SQLreader("resultanalysis")
                    If Not resultAnalysisBlob.GetType().Name.Contains("Null") Then
                        Dim fileBytes() As Byte
                        fileBytes = CType(resultAnalysisBlob, Byte())
                        If fileBytes.Length > 0 Then
                            resultanalysis2 = BlobToImage(fileBytes)

                            resultAnalysisFile = imageRelDir + imageTimeString.Replace(":", "_") + " resultanalysis.png"
                            resultanalysis2.Save(imageDestDir + imageTimeString.Replace(":", "_") + " resultanalysis.png", Imaging.ImageFormat.Png)
                        End If
                    End If


                    Dim dropImageBlob = SQLreader("dropimage")
                    If Not dropImageBlob.GetType().Name.Contains("Null") Then
                        Dim fileBytes() As Byte
                        fileBytes = CType(dropImageBlob, Byte())
                        If fileBytes.Length > 0 Then
                            dropimage2 = BlobToImage(fileBytes)

                            dropImageFile = imageRelDir + imageTimeString.Replace(":", "_") + " dropimage.png"
                            dropimage2.Save(imageDestDir + imageTimeString.Replace(":", "_") + " dropimage.png", Imaging.ImageFormat.Png)

                        End If
                    End If

                    ' For wetting image 2 onward, the substrate kept from image 1 of this database
                    ' is saved again under this image's name instead of reading the row's own
                    ' blob. If image 1 was not met in this database, the flag is false and the
                    ' row's own blob is used.
                    If (wettingFollowingImage And lastSurfImageEnable) Then
                        substrateImageFile = imageRelDir + imageTimeString.Replace(":", "_") + " substrateimage.png"
                        substrateimage.Save(imageDestDir + imageTimeString.Replace(":", "_") + " substrateimage.png", Imaging.ImageFormat.Png)
                    Else

                        Dim substrateImageBlob = SQLreader("substrateimage")
                        If Not substrateImageBlob.GetType().Name.Contains("Null") Then

                            Dim fileBytes() As Byte
                            fileBytes = CType(substrateImageBlob, Byte())
                            If fileBytes.Length > 0 Then

                                substrateimage2 = BlobToImage(fileBytes)

                                ' Only image 1 of a sequence stores its substrate for the images
                                ' that follow it.
                                If wettingFirstImage Then
                                    substrateimage = substrateimage2
                                    lastSurfImageEnable = True
                                End If

                                substrateImageFile = imageRelDir + imageTimeString.Replace(":", "_") + " substrateimage.png"
                                substrateimage2.Save(imageDestDir + imageTimeString.Replace(":", "_") + " substrateimage.png", Imaging.ImageFormat.Png)

                            End If
                        End If
                    End If

                    If isPeelPlyResult Then
                        ' The ID image is read only for peel ply results and in its own handler,
                        ' so a table without that column does not stop the row.
                        Try
                            Dim peelPlyIDImage = SQLreader("peelPlyIDImage")
                            If Not peelPlyIDImage.GetType().Name.Contains("Null") Then
                                Dim fileBytes() As Byte
                                fileBytes = CType(peelPlyIDImage, Byte())
                                If fileBytes.Length > 0 Then
                                    idimage2 = BlobToImage(fileBytes)
                                    idImageFile = imageRelDir + imageTimeString.Replace(":", "_") + " idimage.png"
                                    idimage2.Save(imageDestDir + imageTimeString.Replace(":", "_") + " idimage.png", Imaging.ImageFormat.Png)
                                End If
                            End If
                        Catch ex As Exception
                            Console.WriteLine(ex.Message)
                            Console.WriteLine("peelPlyIDImage exception: ")
                        End Try
                    End If

                    ' These four columns each have their own handler, so a database lacking one
                    ' still fills the others.
                    Try
                        pressureResponse = SQLreader("pressureResponse")
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("pressureResponse sqlread exception: " & CSVrowNum - 1)
                    End Try

                    Try
                        result_odometer = SQLreader("result_odometer")
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("result_odometer sqlread exception: " & CSVrowNum - 1)
                    End Try

                    Try
                        [type] = SQLreader("type")
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("type sqlread exception: " & CSVrowNum - 1)
                    End Try

                    Try
                        warnLimit = SQLreader("warnLimit")
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("warnLimit sqlread exception: " & CSVrowNum - 1)
                    End Try


                    Dim analysisOCV As Boolean = False

                    ' Matching "rue" or "RUE" accepts True, true and TRUE.
                    Try
                        If useOCVAnalysis.Contains("rue") Or useOCVAnalysis.Contains("RUE") Then
                            analysisOCV = True
                        End If
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("useOCVAnalysis parse exception: " & CSVrowNum - 1)
                    End Try


                    ' Only the settings of the detection method actually used are kept. OCV
                    ' analysis clears the first-pass multipliers and radius limits, while the
                    ' other method clears the dynamic detection settings and writes FALSE.
                    If (analysisOCV = True) Then
                        nPass1FarMultiplier = ""
                        nPass1NearMultiplier = ""

                        nMaxDropRadiusPercent = ""
                        nMinDropRadiusPercent = ""

                    Else
                        useOCVAnalysis = "FALSE"
                        edgeWidth = ""
                        derivativeLength = ""
                        blobMergeRemaining = ""
                        blobMinimumDiameter = ""
                        blobMaximumDiameter = ""
                        blobMergeDistance = ""

                        edgeOuterIgnoreFirstPass = ""
                        edgeCenterIgnoreFirstPass = ""

                        edgeTargetDiameterMinimumFirstPass = ""

                        edgeTargetDiameterNoBlobFound = ""
                        centerBlurSize = ""

                        invertFinding = ""
                    End If

                    Dim processReferenceString As String
                    Dim processPassFailString As String
                    Dim processProductPassFailString As String
                    Dim processAvgString As String
                    Dim processStdDevString As String
                    Dim processProductAvgString As String
                    Dim processProductStdDevString As String
                    Dim processCurrentProductString As String
                    Dim processCurrentMeasurementString As String
                    Dim processNumberOfProductsString As String
                    Dim processMeasurementsPerProductString As String
                    Dim processUpperLimitString As String
                    Dim processLowerLimitString As String
                    Dim processStdDevLimitString As String
                    Dim processNumberOfWettingFailuresString As String
                    Dim processNumberOfWettingFailuresAllowedString As String
                    ' Batch ("process") columns are read together. Any failure marks the row as
                    ' not part of a batch and blanks them all, which also skips the
                    ' last-in-product and last-in-batch logic below.
                    Try

                        processReferenceString = SQLreader("batchReference")
                        processPassFailString = SQLreader("batchPassFail")
                        processProductPassFailString = SQLreader("batchProductPassFail")
                        processAvgString = SQLreader("batchAvg")
                        processStdDevString = SQLreader("batchStdDev")
                        processProductAvgString = SQLreader("batchProductAvg")
                        processProductStdDevString = SQLreader("batchProductStdDev")
                        processCurrentProductString = SQLreader("batchCurrentProduct")
                        processCurrentMeasurementString = SQLreader("batchCurrentMeasurement")

                        processNumberOfProductsString = SQLreader("batchNumberOfProducts")
                        processMeasurementsPerProductString = SQLreader("batchMeasurementsPerProduct")
                        processUpperLimitString = SQLreader("batchUpperLimit")
                        processLowerLimitString = SQLreader("batchLowerLimit")
                        processStdDevLimitString = SQLreader("batchStdDevLimit")
                        processNumberOfWettingFailuresString = SQLreader("batchNumberOfSurfactantDet")
                        processNumberOfWettingFailuresAllowedString = SQLreader("batchNumberOfSurfactantDetAllowed")

                    Catch ex As Exception
                        hadBatchProcess = False
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("mbatch sqlread exception: " & CSVrowNum - 1)

                        processReferenceString = ""
                        hadBatchProcess = False
                        processPassFailString = ""
                        processProductPassFailString = ""
                        processAvgString = ""
                        processStdDevString = ""
                        processProductAvgString = ""
                        processProductStdDevString = ""
                        processCurrentProductString = ""
                        processCurrentMeasurementString = ""
                        processNumberOfProductsString = ""
                        processMeasurementsPerProductString = ""
                        processUpperLimitString = ""
                        processLowerLimitString = ""
                        processStdDevLimitString = ""
                        processNumberOfWettingFailuresString = ""
                        processNumberOfWettingFailuresAllowedString = ""


                    End Try

                    ' Averages and deviations are rounded to two places, so 12.3456 gives 12.35. A
                    ' non-numeric value throws, leaving it and the later ones as read.
                    Try
                        If Not processAvgString = "" Then
                            processAvgString = Math.Round(CDbl(processAvgString), 2)
                        End If
                        If Not processStdDevString = "" Then
                            processStdDevString = Math.Round(CDbl(processStdDevString), 2)
                        End If
                        If Not processProductAvgString = "" Then
                            processProductAvgString = Math.Round(CDbl(processProductAvgString), 2)
                        End If
                        If Not processProductStdDevString = "" Then
                            processProductStdDevString = Math.Round(CDbl(processProductStdDevString), 2)
                        End If
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Console.WriteLine("round batch exception: " & CSVrowNum - 1)

                    End Try


                    ' A batch runs as measurements within products. Only the last row of a product
                    ' keeps the product average and deviation, and only the last row of the batch
                    ' keeps the batch ones; these flags decide which this row is.
                    Dim processLast As Boolean = False
                    Dim processProductLast As Boolean = False


                    'check for pass fail, if failing either only show last
                    If Not processProductPassFailString = "" Then
                        processProductLast = True
                    End If

                    If Not processPassFailString = "" Then
                        processLast = True
                    End If

                    ' When the row carries neither verdict, the code looks ahead to the next row
                    ' with a measurement number. If that is the current number plus one, the
                    ' product goes on; anything else, or the end of the table, ends both product
                    ' and batch here. Rows with an empty measurement number are stepped over. The
                    ' comparison is numeric, so current "2" and next "3" match.
                    If (hadBatchProcess And processProductLast = False And processLast = False) Then
                        Try
                            Dim tentativeCSVrowNumberOfCurrentProduct As Integer = CSVrowNum + 1
                            Dim currentMeasurementFound As Boolean = False
                            Dim currentMeasurementNull As Boolean = False
                            While (currentMeasurementFound = False And currentMeasurementNull = False)

                                Console.WriteLine("searchingRow " & tentativeCSVrowNumberOfCurrentProduct)

                                Dim nextRowCommand = SQLconnect.CreateCommand()

                                nextRowCommand.CommandText = "SELECT * FROM table1 " & "LIMIT 1 OFFSET " & tentativeCSVrowNumberOfCurrentProduct

                                Dim nextRowReader As SQLiteDataReader = nextRowCommand.ExecuteReader()

                                While (nextRowReader.Read())

                                    Dim nextCurrentMeasurementString As String = ""
                                    Try
                                        nextCurrentMeasurementString = nextRowReader("batchCurrentMeasurement")
                                    Catch ex As Exception
                                        Console.WriteLine("NextCurrentMeasurement exception")
                                        Console.WriteLine(ex.Message)
                                    End Try

                                    Console.WriteLine("NextCurrentMeasurement " + nextCurrentMeasurementString)
                                    If Not nextCurrentMeasurementString = "" Then
                                        currentMeasurementFound = True
                                        If nextCurrentMeasurementString = processCurrentMeasurementString + 1 Then
                                            processProductLast = False
                                            processLast = False
                                        Else
                                            processProductLast = True
                                            processLast = True
                                        End If
                                    End If
                                End While
                                tentativeCSVrowNumberOfCurrentProduct += 1
                                ' Offsets run from 0 to numberOfRows - 1, and the search stops
                                ' once the offset passes numberOfRows. With 10 rows and the
                                ' current row at 8, if offset 9 holds no measurement number,
                                ' offset 10 is tried, returns nothing, and the row is treated as
                                ' last.
                                If tentativeCSVrowNumberOfCurrentProduct > numberOfRows Then
                                    Console.WriteLine("searchingRow > NumberOfResults")
                                    Console.WriteLine(tentativeCSVrowNumberOfCurrentProduct & " > " & numberOfRows)
                                    processProductLast = True
                                    processLast = True
                                    currentMeasurementNull = True
                                End If


                                nextRowCommand.Dispose()
                                nextRowReader.Close()
                            End While
                        Catch ex As Exception
                            Console.WriteLine(ex.Message)
                            Console.WriteLine("exception caught NextCurrentMeasurement, probably no next measurement or null, end product run")
                            processProductLast = True
                            processLast = True
                        End Try
                    End If

                    ' Runs only for a row that ends a product without a batch verdict. The next
                    ' row with a product number decides: the current product plus one means the
                    ' batch continues, while anything else, or reaching the end of the table,
                    ' makes this row end the batch.
                    If (hadBatchProcess And processLast = False And processProductLast = True) Then
                        Try
                            Dim tentativeCSVrowNumberOfCurrentBatch As Integer = CSVrowNum + 1
                            Dim currentProductFound As Boolean = False
                            Dim currentProductNull As Boolean = False
                            While (currentProductFound = False And currentProductNull = False)

                                Console.WriteLine("searchingRow2 " & tentativeCSVrowNumberOfCurrentBatch)

                                Dim nextRowCommand = SQLconnect.CreateCommand()

                                nextRowCommand.CommandText = "SELECT * FROM table1 " & "LIMIT 1 OFFSET " & tentativeCSVrowNumberOfCurrentBatch

                                Dim nextRowReader As SQLiteDataReader = nextRowCommand.ExecuteReader()

                                While (nextRowReader.Read())

                                    Dim nextCurrentProductString As String = ""
                                    Try
                                        nextCurrentProductString = nextRowReader("batchCurrentProduct")
                                    Catch ex As Exception
                                        Console.WriteLine("NextCurrentProduct exception")
                                        Console.WriteLine(ex.Message)
                                    End Try

                                    Console.WriteLine("NextCurrentProduct " + nextCurrentProductString)
                                    If Not nextCurrentProductString = "" Then
                                        currentProductFound = True
                                        If nextCurrentProductString = processCurrentProductString + 1 Then
                                            processLast = False
                                        Else
                                            processLast = True
                                        End If
                                    End If

                                End While
                                tentativeCSVrowNumberOfCurrentBatch += 1
                                If tentativeCSVrowNumberOfCurrentBatch > numberOfRows Then
                                    Console.WriteLine("searchingRow2 > NumberOfResults")
                                    processLast = True
                                    currentProductNull = True
                                End If

                                nextRowCommand.Dispose()
                                nextRowReader.Close()
                            End While
                        Catch ex As Exception
                            Console.WriteLine(ex.Message)
                            Console.WriteLine("exception caught NextCurrentProduct, probably no next measurement or null, end product run")
                            processLast = True
                        End Try
                    End If
                    Console.WriteLine("hadBatch " & hadBatchProcess)
                    Console.WriteLine("isLastInProduct " & processProductLast)
                    Console.WriteLine("isLastInBatch " & processLast)

                    ' Rows before the end of a product lose their average columns, and a product's
                    ' last row hands its product average and deviation to the batch lists.
                    If (hadBatchProcess And processProductLast = False) Then
                        processAvgString = ""
                        processStdDevString = ""
                        processProductAvgString = ""
                        processProductStdDevString = ""
                    Else
                        If (hadBatchProcess And processProductLast) Then
                            Console.WriteLine("adding last in product avg " & processProductAvgString)
                            outCSVBatchProductAvgs.Add(processProductAvgString)
                            outCSVBatchProductStdDevs.Add(processProductStdDevString)
                        End If

                    End If

                    ' The batch average and deviation appear only on the batch's last row.
                    If (hadBatchProcess And processLast = False) Then
                        processAvgString = ""
                        processStdDevString = ""

                    End If

                    ' A batch that ended without a verdict drops its collected product values, so
                    ' they are not carried into the next finished batch's line.
                    If hadBatchProcess = True And processProductLast = True And processLast = True And processPassFailString = "" Then
                        Console.WriteLine("early term outCSVBatchProductAvgs.Clear")
                        outCSVBatchProductAvgs.Clear()
                        outCSVBatchProductStdDevs.Clear()
                    End If

                    ' Twelve empty columns by default: after one of these twelve commas is removed
                    ' below, eleven separators remain for the twelve field columns of
                    ' dataCSVColHead.
                    Dim dataCSVColVal As String = ",,,,,,,,,,,,"

                    Dim batchRefToUse As String = processReferenceString

                    ' A reference beginning with #FieldData# carries the field names and data: the
                    ' first field becomes the reference, and the built string replaces the empty
                    ' columns. That string is also cut by one character below, so it must end with
                    ' a separator too.
                    If processReferenceString.StartsWith("#FieldData#") Then
                        Console.WriteLine("batchreference had #FieldData#")
                        batchRefToUse = GetField1Data(processReferenceString)

                        dataCSVColVal = BuildBatchStringFromFieldData(processReferenceString, ",", False, True)

                    Else
                        Console.WriteLine("batchreference lacking #FieldData#")
                    End If

                    batchRefToUse = ReplaceCRLFAndComma(batchRefToUse)
                    Console.WriteLine("batchRefToUse after comma replace: " & batchRefToUse)
                    Console.WriteLine("fieldString before last comma remove " & dataCSVColVal)

                    'remove trailing comma
                    dataCSVColVal = dataCSVColVal.Substring(0, dataCSVColVal.Length - 1)

                    Console.WriteLine("fieldString " & dataCSVColVal)
                    Console.WriteLine("batchRefToUse " & batchRefToUse)

                    ' A finished batch with a verdict adds one line to completed_processes.csv,
                    ' with product pairs after the field columns. With product averages 10.123 and
                    ' 11.5 and deviations 0.456 and 0.3, the tail is ",10.12,0.46,11.5,0.3".
                    If hadBatchProcess And processLast And processPassFailString <> "" Then
                        If maxNumOfProducts < outCSVBatchProductAvgs.Count Then
                            maxNumOfProducts = outCSVBatchProductAvgs.Count
                        End If
                        Console.WriteLine("outCSVBatchProductAvgs.Size" & outCSVBatchProductAvgs.Count)
                        Dim productColumnsString As String = ""
                        For a = 0 To outCSVBatchProductAvgs.Count - 1
                            productColumnsString = productColumnsString & "," & Math.Round(CDbl(outCSVBatchProductAvgs(a)), 2) & "," & Math.Round(CDbl(outCSVBatchProductStdDevs(a)), 2)
                        Next
                        Console.WriteLine("productColumnsString " & productColumnsString)
                        outCSVBatchCompleted.Add(SQLreader("username") & "," & resultTimeString & "," & SQLreader("profile").Replace(",", ";") & "," & batchRefToUse & "," & processPassFailString & "," & processAvgString & "," & processStdDevString & "," & processNumberOfProductsString & "," & processMeasurementsPerProductString & "," & processUpperLimitString & "," & processLowerLimitString & "," & processStdDevLimitString & "," & processNumberOfWettingFailuresString & "," & processNumberOfWettingFailuresAllowedString & "," & dataCSVColVal & productColumnsString)
                        ' Clearing here starts the next batch with empty product lists.
                        outCSVBatchProductAvgs.Clear()
                        outCSVBatchProductStdDevs.Clear()
                    End If

                    ' Each link is a spreadsheet HYPERLINK formula carrying its own trailing
                    ' comma, so the rows below concatenate these cells without separators. A
                    ' missing image becomes just the comma, which gives an empty cell.
                    Dim resultImageStr As String = "=HYPERLINK(""" + resultImageFile + """),"
                    Dim subtractImageString As String = "=HYPERLINK(""" + subtractImageFile + """),"
                    Dim subtractAnalysisString As String = "=HYPERLINK(""" + subtractAnalysisFile + """),"
                    Dim resultAnalysisString As String = "=HYPERLINK(""" + resultAnalysisFile + """),"
                    Dim dropImageString As String = "=HYPERLINK(""" + dropImageFile + """),"
                    Dim substrateImageString As String = "=HYPERLINK(""" + substrateImageFile + """),"
                    Dim idimageImageString As String = "=HYPERLINK(""" + idImageFile + """),"

                    Console.WriteLine("dropimagestring " + dropImageFile)
                    Console.WriteLine("dropimagestring " & dropImageFile.Length)
                    Console.WriteLine("dropimagestring " & (dropImageFile.Length = 4))

                    If resultImageFile.Length = 4 Then
                        resultImageStr = ","
                    End If
                    If subtractImageFile.Length = 4 Then
                        subtractImageString = ","
                    End If
                    If subtractAnalysisFile.Length = 4 Then
                        subtractAnalysisString = ","
                    End If
                    If resultAnalysisFile.Length = 4 Then
                        resultAnalysisString = ","
                    End If
                    If dropImageFile.Length = 4 Then
                        dropImageString = ","
                    End If
                    If substrateImageFile.Length = 4 Then
                        substrateImageString = ","
                    End If
                    If idImageFile.Length = 4 Then
                        idimageImageString = ","
                    End If

                    ' The substrate link is the last column of the peel ply and reduced CSV lines,
                    ' so its comma is dropped to avoid a trailing empty column. In results.csv it
                    ' keeps the comma because the batch reference follows it.
                    Dim substrateImageStringNoComma As String = substrateImageString.Replace(",", "")

                    ' Peel ply results do not reach results.csv, reg_results.csv or the HTML;
                    ' their line is buffered under the part number.
                    If isPeelPlyResult Then
                        Dim username As String = SQLreader("username")
                        Dim persistentNote As String = SQLreader("persistentNote")
                        persistentNote = persistentNote.Replace(",", ";")
                        Dim ContactAngle As Double = SQLreader("ContactAngle")
                        Dim profile As String = SQLreader("profile").Replace(",", ";")
                        Dim passorfail As String = SQLreader("passorfail")
                        Dim timestamp As String = SQLreader("timestamp")
                        Dim peelPlyPresentUpperLimit As String = SQLreader("peelPlyPresentUpperLimit")
                        Dim peelPlyPresentLowerLimit As String = SQLreader("peelPlyPresentLowerLimit")
                        Dim peelPlyAbsentUpperLimit As String = SQLreader("peelPlyAbsentUpperLimit")
                        Dim peelPlyAbsentLowerLimit As String = SQLreader("peelPlyAbsentLowerLimit")
                        Dim peelPlyPartNumber As String = SQLreader("peelPlyPartNumber")
                        Dim peelPlyPartSessionNumber As String = SQLreader("peelPlyPartSessionNumber")

                        Dim peelPlyOverrideReason As String = SQLreader("peelPlyOverrideReason")
                        peelPlyOverrideReason = peelPlyOverrideReason.Replace(",", ";")
                        Dim peelPlySessionImageNumber As String = SQLreader("peelPlySessionImageNumber")

                        ' Nineteen cells in the order of header_peelply: the fifteen values here,
                        ' followed by the ID, result, processed and substrate links.
                        Dim outCSVpeelply As String = peelPlyPartNumber + "," + peelPlyPartSessionNumber + "," + peelPlySessionImageNumber + "," + peelPlyMode + "," + passorfail + "," + username + "," + profile + "," + timestamp + "," + CStr(ContactAngle) + "," + peelPlyPresentLowerLimit + "," + peelPlyPresentUpperLimit + "," + peelPlyAbsentLowerLimit + "," + peelPlyAbsentUpperLimit + "," + peelPlyOverrideReason + "," + persistentNote

                        outCSVpeelply += "," + idimageImageString + resultImageStr + subtractImageString + substrateImageStringNoComma

                        ' The key exists because the part-number pass seeded every distinct part.
                        ' A part's lines accumulate in reading order.
                        outCSVpeelplyMEAS(peelPlyPartNumber) += outCSVpeelply + vbNewLine
                    Else
                        ' Builds the results.csv line. Many values come straight from the reader,
                        ' while analysis options, dyne, batch, field, detection and wetting values
                        ' use the cleaned variables prepared above. Exposure appears twice: first
                        ' from analysisOptions, then from its own column.
                        outCSV.WriteLine(SQLreader("username") & "," & dropNoteString & "," & Parse(SQLreader("ContactAngle")) & "," & dynesString & "," & mindyneString & "," & maxdyneString & "," & SQLreader("profile").Replace(",", ";") & "," & SQLreader("minangle") & "," & SQLreader("maxangle") & "," & Parse(SQLreader("droparea")) & "," & SQLreader("passorfail") & "," & SQLreader("acceptedorrejected") & "," & SQLreader("timestamp") & "," & SQLreader("dropnumber") & "," & SQLreader("opticalcal") & "," & SQLreader("diamcorrectB") & "," & SQLreader("illumination") & "," & SQLreader("pressure") & "," & SQLreader("numberofdroplets") & "," & SQLreader("valveSpikeTime") & "," & SQLreader("valveOpenTime") & "," & SQLreader("valvePeriod") & "," & SQLreader("cartridgeserial") & "," & SQLreader("weightcal") & "," & nPass1FarMultiplier & "," & nPass1NearMultiplier & "," & nPass2FarMultiplier & "," & nPass2NearMultiplier & "," & nPass3FarMultiplier & "," & nPass3NearMultiplier & "," & nManualDropCenterXpercent & "," & nManualDropCenterYpercent & "," & nMaxDropRadiusPercent & "," & nMinDropRadiusPercent & "," & exposure & "," & blurPasses & "," & blurRadius & "," & SQLreader("exposure") & "," & resultImageStr & subtractImageString & subtractAnalysisString & resultAnalysisString & dropImageString & substrateImageString & batchRefToUse & "," & processPassFailString & "," & processProductPassFailString & "," & processAvgString & "," & processStdDevString & "," & processProductAvgString & "," & processProductStdDevString & "," & processCurrentProductString & "," & processCurrentMeasurementString & "," & processNumberOfProductsString & "," & processMeasurementsPerProductString & "," & processUpperLimitString & "," & processLowerLimitString & "," & processStdDevLimitString & "," & processNumberOfWettingFailuresString & "," & processNumberOfWettingFailuresAllowedString & "," & dataCSVColVal & "," & useOCVAnalysis & "," & edgeWidth & "," & derivativeLength & "," & blobMinimumDiameter & "," & blobMaximumDiameter & "," & blobMergeRemaining & "," & blobMergeDistance & "," & edgeTargetDiameterMinimumFirstPass & "," & edgeTargetDiameterNoBlobFound & "," & centerBlurSize & "," & edgeOuterIgnoreFirstPass & "," & edgeCenterIgnoreFirstPass & "," & invertFinding & "," & wettingTotalNumberOfImagesString & "," & wettingCurrentImageNumberString & "," & wettingMillisecondsSinceFirstImageString & "," & wettingDeltaString & "," & wettingPassFailString & "," & wettingDeltaToleranceString & "," & stability & "," & productName & "," & measurementName & "," & pressureResponse & "," & result_odometer & "," & [type] & "," & warnLimit)


                        If hadDyneResult Then
                            outCSVreg.WriteLine(SQLreader("username") & "," & dropNoteString & "," & Parse(SQLreader("ContactAngle")) & "," & SQLreader("profile").Replace(",", ";") & "," & SQLreader("minangle") & "," & SQLreader("maxangle") & "," & dynesString & "," & mindyneString & "," & maxdyneString & "," & SQLreader("passorfail") & "," & SQLreader("acceptedorrejected") & "," & SQLreader("timestamp") & "," & SQLreader("dropnumber") & "," & SQLreader("cartridgeserial") & "," & wettingCurrentImageNumberString & "," & wettingDeltaString & "," & wettingPassFailString & "," & [type] & "," & warnLimit & "," & resultImageStr & subtractImageString & subtractAnalysisString & resultAnalysisString & dropImageString & substrateImageStringNoComma)
                        Else
                            outCSVreg.WriteLine(SQLreader("username") & "," & dropNoteString & "," & Parse(SQLreader("ContactAngle")) & "," & SQLreader("profile").Replace(",", ";") & "," & SQLreader("minangle") & "," & SQLreader("maxangle") & "," & SQLreader("passorfail") & "," & SQLreader("acceptedorrejected") & "," & SQLreader("timestamp") & "," & SQLreader("dropnumber") & "," & SQLreader("cartridgeserial") & "," & wettingCurrentImageNumberString & "," & wettingDeltaString & "," & wettingPassFailString & "," & [type] & "," & warnLimit & "," & resultImageStr & subtractImageString & subtractAnalysisString & resultAnalysisString & dropImageString & substrateImageStringNoComma)
                        End If

                        Dim imageAttributes As String = " "


                        ' Marks results recorded in service or LabVIEW mode after the user name;
                        ' when both are present the suffix is " Service LabView".
                        Dim modeSuffix As String = ""
                        If SQLreader("analysisOptions").ToString.Contains("LABVIEW") Then
                            modeSuffix = " LabView"

                        End If
                        If SQLreader("analysisOptions").ToString.Contains("SERVICE") Then
                            modeSuffix = " Service" + modeSuffix
                        End If
                        outHtml.WriteLine("<tr>")
                        ' The row number is the overall position across all databases. It counts
                        ' skipped raw rows and peel ply results, so it can jump.
                        outHtml.WriteLine("<td>" & progressConvertedCount & "</td>")
                        outHtml.WriteLine("<td>" & HtmlText(SQLreader("dropnumber")) & "</td>")
                        outHtml.WriteLine("<td>" & HtmlText(SQLreader("cartridgeserial")) & "</td>")
                        outHtml.WriteLine("<td>" & HtmlText(SQLreader("username")) & modeSuffix & "</td>")
                        outHtml.WriteLine("<td>" & HtmlText(SQLreader("timestamp")) & "</td>")
                        outHtml.WriteLine("<td>" & HtmlText(SQLreader("pressure")) & "</td>")
                        outHtml.WriteLine("<td>" & HtmlText(SQLreader("ContactAngle")) & "</td>")
                        outHtml.WriteLine("<td>" + HtmlText(dynesString) + "</td>")
                        outHtml.WriteLine("<td>" & HtmlText(SQLreader("profile")) & "</td>")
                        outHtml.WriteLine("<td>" & HtmlText(SQLreader("passorfail")) & "</td>")
                        outHtml.WriteLine("<td>" & HtmlText(SQLreader("acceptedorrejected")) & "</td>")

                        ' Thumbnails are drawn at 64 pixels, and a missing image keeps the src
                        ' Null.
                        outHtml.WriteLine("<td><img " + imageAttributes + " src=""" + HtmlText(resultImageFile) + """ alt=""HTML5 Icon"" style=""width:64px;height:64px""> </td>")


                        outHtml.WriteLine("<td><img " + imageAttributes + " src=""" + HtmlText(subtractImageFile) + """ alt=""HTML5 Icon"" style=""width:64px;height:64px""> </td>")

                        outHtml.WriteLine("<td><img " + imageAttributes + " src=""" + HtmlText(subtractAnalysisFile) + """ alt=""HTML5 Icon"" style=""width:64px;height:64px""> </td>")
                        outHtml.WriteLine("<td><img " + imageAttributes + " src=""" + HtmlText(resultAnalysisFile) + """ alt=""HTML5 Icon"" style=""width:64px;height:64px""> </td>")
                        outHtml.WriteLine("</tr>")

                    End If

                    ' Lets the progress form repaint and the window respond during a long
                    ' conversion.
                    Application.DoEvents()
                End While
                ' The reader is closed before the shared command runs again for the next offset.
                SQLreader.Close()
            Next

            SQLcommand.Dispose()
            SQLconnect.Close()
        Next

        outCSV.Close()
        outCSVreg.Close()

        ' Parts are written in string order of their number, so "10" comes before "9". Each part's
        ' lines keep the order in which they were read.
        If peelPlyRows > 0 Then
            Dim outCSVpeelplyList As List(Of String) = outCSVpeelplyMEAS.Keys.ToList()

            ' Sort the List of names.
            outCSVpeelplyList.Sort()
            For Each partNumber As String In outCSVpeelplyList
                Console.WriteLine("{0} -> {1}", partNumber, outCSVpeelplyMEAS(partNumber))
                outCSV_peelply.Write(outCSVpeelplyMEAS(partNumber))
            Next

            outCSV_peelply.Flush()

            outCSV_peelply.Close()
        End If


        ' The file is written only when at least one batch finished with a verdict. Product
        ' columns are numbered from 1 to maxNumOfProducts, so 3 products give productAvg1 and
        ' productStdDev1 through productAvg3 and productStdDev3. Lines from batches with fewer
        ' products simply end earlier.
        If outCSVBatchCompleted.Count > 0 Then
            Dim outCSVBatchCompleted_out As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(outCSVBatchCompletedFile, False)

            Console.WriteLine("maxNumOfProducts " & maxNumOfProducts)
            Dim productColumnsHeader As String = ""
            If maxNumOfProducts > 0 Then
                For a = 1 To maxNumOfProducts
                    productColumnsHeader = productColumnsHeader & ",productAvg" & a & ",productStdDev" & a
                Next

            End If

            Dim header As String = "username," +
                "timestamp," +
                "profile," +
                "processReference," +
                "processPassFail," +
                "processAvg," +
                "processStdDev," +
                "processNumberOfProducts," +
                "processMeasurementsPerProduct," +
                "processUpperLimit," +
                "processLowerLimit," +
                "processStdDevLimit," +
                "processNumberOfWettingFailures," +
                "processNumberOfWettingFailuresAllowed," +
                dataCSVColHead +
                productColumnsHeader

            outCSVBatchCompleted_out.WriteLine(header)

            For I = 0 To outCSVBatchCompleted.Count - 1
                Console.WriteLine("writing line: " & outCSVBatchCompleted(I))
                outCSVBatchCompleted_out.WriteLine(outCSVBatchCompleted(I))
            Next

            outCSVBatchCompleted_out.Flush()

            outCSVBatchCompleted_out.Close()
        End If

        ' Defines functions that resize an image element to 512 or 64 pixels.
        outHtml.WriteLine("<script>")
        outHtml.WriteLine("function bigImg(x) {")
        outHtml.WriteLine("    x.style.height = ""512px"";")
        outHtml.WriteLine("    x.style.width = ""512px"";")
        outHtml.WriteLine("}")
        outHtml.WriteLine("function normalImg(x) {")
        outHtml.WriteLine("    x.style.height = ""64px"";")
        outHtml.WriteLine("    x.style.width = ""64px"";")
        outHtml.WriteLine("}")
        outHtml.WriteLine("</script>")
        outHtml.WriteLine("</table>")

        outHtml.WriteLine("</body>")
        outHtml.WriteLine("</html>")

        outHtml.Close()

        ' Hides the progress form shown before the main pass.
        Progress.Hide()

    End Sub

    ''' <summary>
    ''' Concatenating with an empty string turns any value, numbers and Nothing included, into text.
    ''' WebUtility.HtmlEncode then escapes characters such as &lt; and &amp;, so database text
    ''' cannot break the table markup.
    ''' </summary>
    Private Shared Function HtmlText(value As Object) As String
        Dim text As String = "" & value
        Return System.Net.WebUtility.HtmlEncode(text)
    End Function
End Class
