Imports System.Threading

Module ModuleMain

    Dim batchMode

    Dim GarlaRex

    Const dbTable = "DataTable"
    Const GARLAREX_API = "GarlaRex.API"

    Const VERSION = "CSV To SQLite Parser v1.4 | "

    Dim hSQLite
    ''' <summary>
    ''' Starts as a semicolon and becomes a tab only when the header has no semicolon but does
    ''' contain a tab; the same value splits every data row.
    ''' </summary>
    Dim separator = ";"
    Dim dbFilename = ""
    Dim entete = ""

    Sub Main()

        batchMode = True

        Dim WshShell = CreateObject("WScript.Shell")

        Dim FileSystemObject = CreateObject("Scripting.FileSystemObject")
        Dim Dictionnary = CreateObject("Scripting.Dictionary")

        Dim File

        Dim sf

        Dim start_tick

        Dim fileSize
        Dim hSQLite As Long
        Dim line, sQry
        Dim ctr
        Dim hStringValueTable As Long

        GarlaRex = CreateObject(GARLAREX_API)

        'Set cpu affinity 
        GarlaRex.SetCPUCoreAffinity("1")
        GarlaRex.SetCPUCoreAffinity("PRIORITY_HIGH:0")

        'Single file batch parsing
        If batchMode Then

            ' An empty result from the dialog sends control to the Else branch, which ends the
            ' program.
            File = GarlaRex.GetOpenDlgFileName("CSV File (*.txt)|*.txt|CSV File (*.csv)|*.csv", "Opening...", 95)

            If Len(File) > 0 Then
                sf = FileSystemObject.OpenTextFile(File, 1, False)
                Dim temp = Split(File, "\")

                ' Keyed by the file name without its folder; the Items of this dictionary are the
                ' paths the import loop walks.
                Dictionnary.Add(temp(UBound(temp)), File)
                dbFilename = File + ".sqlite"

                ' A leftover journal next to the database is removed before the database is
                ' opened.
                If FileSystemObject.FileExists(dbFilename + "-journal") Then FileSystemObject.DeleteFile(dbFilename + "-journal")

                If FileSystemObject.FileExists(File) = False Then
                    Exit Sub
                End If

                FileSystemObject.GetFile(File)

                sf.Close()
                sf = FileSystemObject.OpenTextFile(File, 1, False)
                entete = sf.ReadLine()

                ' A result of zero or less is treated as the separator being absent; tab is then
                ' tried, and if neither is found the run stops without creating a database.
                If GarlaRex.FindString(entete, separator) <= 0 Then
                    If GarlaRex.FindString(entete, vbTab) >= 1 Then
                        separator = vbTab
                    Else
                        GarlaRex = Nothing
                        sf.Close()
                        Exit Sub
                    End If
                End If

                sf.Close()

                hSQLite = GarlaRex.CreateSQLiteDBObject(dbFilename)

                ' build query
                Dim headerFields = Split(entete + separator, separator)

                ' Appending a separator before Split adds a trailing empty element, so the loop
                ' stops at UBound-1 to skip it; header "a;b" becomes "a;b;", splits to three items
                ' with UBound 2, and yields columns "a" and "b", all typed Text.
                Dim createTable = "CREATE TABLE " & dbTable & "(" + QuoteIdentifier(headerFields(0)) + " Text"
                For i As Integer = 1 To UBound(headerFields) - 1
                    createTable = createTable + ", " + QuoteIdentifier(headerFields(i)) + " Text"
                Next

                GarlaRex.Echo("Please, wait a moment...")
                GarlaRex.CenterWindow(-1)
                createTable = createTable + ");"

                GarlaRex.SQLite_execDML(hSQLite, createTable)

                ' After the CREATE TABLE, waits three seconds, then polls each second until the
                ' journal file is gone before rows are written.
                Thread.Sleep(3000)

                Do Until Not FileSystemObject.FileExists(dbFilename + "-journal")
                    Thread.Sleep(1000)
                Loop

                ' Holds one slot per header field, because UBound(headerFields) equals the column count.
                hStringValueTable = GarlaRex.MallocStringTable(UBound(headerFields))
            Else
                GarlaRex = Nothing
                FileSystemObject = Nothing
                Exit Sub
            End If
        End If

        ' On démarre le chronomètre.
        start_tick = GarlaRex.GetTimeStampEx(0)

        ' Counts data rows across all files for the console title, while num counts rows of the
        ' current batch.
        ctr = 0
        For Each File In Dictionnary.Items()

            If FileSystemObject.FileExists(File) = False Then
                Exit For
            End If

            fileSize = FileSystemObject.GetFile(File).size

            sf = FileSystemObject.OpenTextFile(File, 1, False)
            GarlaRex.Echo("file: " + File)

            Dim num = 0

            Dim query = ""
            ' The first line is the header, so it is read and discarded here.
            line = sf.ReadLine()

            Do While sf.AtEndOfStream <> True
                ctr = ctr + 1
                ' The appended separator again gives a trailing empty field, which the inner loop
                ' skips.
                line = sf.ReadLine() + separator

                GarlaRex.SetConsoleTitle(VERSION + "Reading line #" & CStr(ctr) + " | Used RAM: " & CStr(GarlaRex.ProbeMemoryStatus(7)) & " KBytes")

                Dim rowFields = Split(line, separator)
                For i As Integer = 0 To UBound(rowFields) - 1
                    GarlaRex.ReplaceStringTableItemAt(hStringValueTable, rowFields(i), i)
                Next

                num = num + 1

                sQry = GarlaRex.SQLite_buildInsertCommand(dbTable, hStringValueTable)
                ' Insert commands are concatenated and run together once 360 rows have built up;
                ' num then restarts at zero.
                query = query + sQry

                If (num Mod 360) = 0 Then
                    GarlaRex.SQLite_execDML(hSQLite, query)
                    query = ""
                    num = 0
                End If

                ' Freed only after its text has been appended to query.
                GarlaRex.FreeBSTR(sQry)

                ' Clearing every slot keeps a short row from inheriting values left by the
                ' previous row.
                resetSQLiteTableValue(hStringValueTable)

            Loop

            ' Ecriture totale en RAM et sur disque du buffer mémoire...
            GarlaRex.SetSQLiteDBObjectCommitTimeout(hSQLite, 0)

            ' Runs the partial last batch; with 1000 data rows, two batches of 360 run in the loop
            ' and the remaining 280 run here.
            If num > 0 Then
                GarlaRex.SQLite_execDML(hSQLite, query)
                Thread.Sleep(3000)
            End If

            sf.Close()

        Next

        ' SQLite DB Timeout cleanup
        Do Until Not FileSystemObject.FileExists(dbFilename + "-journal")
            Thread.Sleep(1000)
        Loop

        ' Closed only after the journal has disappeared, so pending writes finish first.
        GarlaRex.DestroySQLiteDBObject(hSQLite)

        Dim est_time : est_time = GarlaRex.GetTimeStampEx(0)
        Dim timeDiff

        timeDiff = GarlaRex.GetTimeDiff(est_time, start_tick)

        GarlaRex.PopupMsgBox("Done, take time (" & timeDiff & ")", 0) ' timer Diff

        GarlaRex = Nothing
        FileSystemObject = Nothing

    End Sub


    Private Function QuoteIdentifier(name) As String
        ' Wraps the name in double quotes and doubles any quote inside it, so a"b becomes "a""b".
        Return """" & Replace(CStr(name), """", """""") & """"
    End Function

    ''' <summary>
    ''' Sets each item to an empty string, using the table's own item count as the bound.
    ''' </summary>
    Function resetSQLiteTableValue(hStringValueTable)

        Dim ctr

        Dim itemCount : itemCount = GarlaRex.GetStringTableItemCount(hStringValueTable)

        For ctr = 0 To itemCount - 1
            GarlaRex.ReplaceStringTableItemAt(hStringValueTable, "", ctr)
        Next
    End Function

End Module
