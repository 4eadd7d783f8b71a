Imports System.IO
Imports System.Threading
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' Each test runs the built converter under Mono, passes the CSV path on its standard input rather
''' than as an argument, and then inspects the resulting .sqlite file with an SQLite client.
''' </summary>
Public Class CSVToSQLiteTests

    <Fact>
    Public Sub WritesEveryRowOfATabSeparatedFile()
        Dim csv = Path.Combine(NewTempFolder(), "people.txt")
        Dim lines As New List(Of String) From {"name" & vbTab & "note"}
        ' 800 data rows fill two batches of 360 (720 rows), which leaves 80 rows for the flush
        ' that runs after the read loop.
        For i = 1 To 800
            ' The apostrophe in each note checks that values containing single quotes are stored
            ' unchanged.
            lines.Add("name" & i & vbTab & "it's " & i)
        Next
        ' A row with no separator fills only the first column.
        lines.Add("short")
        File.WriteAllLines(csv, lines)

        Dim output = Run("CSVToSQLite.exe", "", csv)

        Assert.Contains("Done, take time (", output)
        Using connection As New SqliteConnection("Data Source=" & csv & ".sqlite")
            connection.Open()
            Dim columns As New List(Of String)
            Using reader = New SqliteCommand("PRAGMA table_info(DataTable)", connection).ExecuteReader()
                While reader.Read()
                    columns.Add(reader.GetString(1))
                End While
            End Using
            Assert.Equal({"name", "note"}, columns)

            Dim rows As New List(Of String)
            Using reader = New SqliteCommand("SELECT name, note FROM DataTable ORDER BY rowid", connection).ExecuteReader()
                While reader.Read()
                    rows.Add(reader.GetString(0) & vbTab & reader.GetString(1))
                End While
            End Using
            ' The short row's note column is stored empty, so the expected line gains a trailing
            ' tab.
            lines(lines.Count - 1) = "short" & vbTab
            Assert.Equal(lines.Skip(1), rows)
        End Using
    End Sub

    <Fact>
    Public Sub EndsWithoutDatabaseOnHeaderWithoutSeparatorOrEmptyAnswer()
        Dim csv = Path.Combine(NewTempFolder(), "plain.csv")
        File.WriteAllLines(csv, {"name", "Ann"})

        ' A header with neither a semicolon nor a tab, and an empty path, must both end the run
        ' before the completion popup.
        Assert.DoesNotContain("Done", Run("CSVToSQLite.exe", "", csv))
        Assert.DoesNotContain("Done", Run("CSVToSQLite.exe", "", ""))
        Assert.False(File.Exists(csv & ".sqlite"))
    End Sub

    <Fact>
    Public Sub LeavesTheFileClosedOnceItsHeaderIsRead()
        Dim csv = Path.Combine(NewTempFolder(), "open.csv")
        File.WriteAllLines(csv, {"a;b", "1;2"})
        Using program = Start("CSVToSQLite.exe", "", csv)
            ' The database is created after the header's stream is closed and seconds before the rows are read.
            Do Until File.Exists(csv & ".sqlite") OrElse program.HasExited
                Thread.Sleep(100)
            Loop
            ' The find command lists the process's file descriptors under /proc that link to the
            ' CSV path, so empty output means no handle to it is open.
            Dim find As New ProcessStartInfo("find", "/proc/" & program.Id & "/fd -lname """ & csv & """") With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            Using openFiles = Process.Start(find)
                Assert.Equal("", openFiles.StandardOutput.ReadToEnd())
            End Using
            Assert.Contains("Done", program.StandardOutput.ReadToEnd())
        End Using
    End Sub

End Class
