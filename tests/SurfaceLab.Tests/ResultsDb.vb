Imports System.Data.SQLite

''' <summary>
''' Makes databases shaped like the instrument's: table1 with the columns that every results
''' database has, plus any the test names.
''' </summary>
Module ResultsDb
    ''' <summary>
    ''' Every table that Create makes starts with these 29 columns in this order; the six from
    ''' resultimage on have no default in Create.
    ''' </summary>
    ReadOnly BaseColumns As String() = {"username", "persistentNote", "ContactAngle", "profile", "minangle", "maxangle",
        "droparea", "passorfail", "acceptedorrejected", "timestamp", "dropnumber", "opticalcal", "diamcorrectB",
        "illumination", "pressure", "numberofdroplets", "valveSpikeTime", "valveOpenTime", "valvePeriod",
        "cartridgeserial", "weightcal", "exposure", "analysisOptions", "resultimage", "subtractimage",
        "subtractanalysis", "resultanalysis", "dropimage", "substrateimage"}

    ' One row per entry of rows; a column that a row leaves out gets a plain value (images stay NULL).
    Sub Create(path As String, extraColumns As String(), ParamArray rows As Dictionary(Of String, Object)())
        Dim columns = BaseColumns.Concat(extraColumns).ToArray()
        Using connection As New SQLiteConnection("Data Source=" & path & ";")
            connection.Open()
            ' Columns are created without types, which SQLite accepts; names are joined as
            ' written, so an extra column must be a plain identifier.
            Run(connection, "CREATE TABLE table1 (" & String.Join(", ", columns) & ")")
            For i = 0 To rows.Length - 1
                ' Defaults vary with the row index i: row 1 gets user1, ContactAngle 41.5,
                ' dropnumber 2 and timestamp seconds 01, and the note default contains a comma.
                Dim values As New Dictionary(Of String, Object) From {
                    {"username", "user" & i}, {"persistentNote", "note, " & i}, {"ContactAngle", 40.5 + i},
                    {"profile", "profile" & i}, {"minangle", 10}, {"maxangle", 90}, {"droparea", 1.25},
                    {"passorfail", "PASS"}, {"acceptedorrejected", "ACCEPTED"},
                    {"timestamp", "2026-12-15 10:00:" & i.ToString("00")}, {"dropnumber", i + 1},
                    {"opticalcal", 1}, {"diamcorrectB", 2}, {"illumination", 3}, {"pressure", 4},
                    {"numberofdroplets", 1}, {"valveSpikeTime", 5}, {"valveOpenTime", 6}, {"valvePeriod", 7},
                    {"cartridgeserial", "C-" & i}, {"weightcal", 8}, {"exposure", 9}, {"analysisOptions", "Product"}}
                ' A row's pairs override defaults or add keys for extra columns; a key that names
                ' no column makes the INSERT fail.
                For Each pair In rows(i)
                    values(pair.Key) = pair.Value
                Next
                Dim names = values.Keys.ToArray()
                Using command = connection.CreateCommand()
                    ' Each value is bound through a parameter named after its column, so no value
                    ' text is spliced into the SQL.
                    command.CommandText = "INSERT INTO table1 (" & String.Join(", ", names) & ") VALUES (" &
                        String.Join(", ", names.Select(Function(n) "@" & n)) & ")"
                    For Each name In names
                        command.Parameters.AddWithValue("@" & name, values(name))
                    Next
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Function Row(ParamArray pairs As Object()) As Dictionary(Of String, Object)
        Dim values As New Dictionary(Of String, Object)
        ' pairs alternates column name and value, so Row("ContactAngle", 12.5, "passorfail",
        ' "FAIL") gives two entries; an odd count throws on the missing last value, and a repeated
        ' name keeps its last value.
        For i = 0 To pairs.Length - 1 Step 2
            values(pairs(i)) = pairs(i + 1)
        Next
        Return values
    End Function

    Private Sub Run(connection As SQLiteConnection, sql As String)
        Using command = connection.CreateCommand()
            command.CommandText = sql
            command.ExecuteNonQuery()
        End Using
    End Sub

    ' A folder of its own for one test.
    Function NewFolder() As String
        ' The GUID in N format is 32 hex digits without hyphens, so each call gets a new empty
        ' folder; nothing here deletes it afterwards.
        Dim folder = Path.Combine(Path.GetTempPath(), "surfacelab-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
