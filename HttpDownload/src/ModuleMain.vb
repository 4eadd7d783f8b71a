' Downloads one HTTP or FTP URL to a local file from the command line while showing progress in
' the console title. Main reads the arguments through GetCommandLine, percent-encodes the URL
' after AnsiToUtf8, and stores the size the server reports in a module field. It then registers a
' polling task with the late-bound API object and blocks in WebClient.DownloadFile. While the
' download runs, GarlaRexMain_onRun compares the growing local file with the stored size and
' rewrites the title, so the shared fields must be set before the task is added.
Imports BelraLio

Module ModuleMain

    ''' <summary>
    ''' ProgID passed to CreateObject to obtain the API object that raises onRun and sets the
    ''' console title.
    ''' </summary>
    Private Const GARLAREX_API As String = "GarlaRex.API"

    Private Const VERSION_HTTP As String = "Simple Http Downloader - version 2.7"

    Private Const VERSION_FTP As String = "Simple Ftp Downloader - version 2.7"

    Private Const VERSION_BOTH As String = "Simple Http/Ftp Downloader - version 2.7"

    ''' <summary>
    ''' Late-bound state shared by Main and GarlaRexMain_onRun; ftpFileSize holds the
    ''' server-reported length for both HTTP and FTP, and ftpFile caches the file object after its
    ''' first lookup.
    ''' </summary>
    Private fso, localFilename, ftpFileSize, ftpFile, verbose, hwndFlash, hWndAlerter, _
                withResume As Object

    ''' <summary>
    ''' WithEvents lets GarlaRexMain_onRun attach to this object's onRun event through its Handles
    ''' clause.
    ''' </summary>
    Public WithEvents GarlaRexMain As API

    ''' <summary>
    ''' Downloads the URL given as first argument to the local file given as second argument.
    ''' </summary>
    Sub Main()
        Dim n As Long
        Dim args = GetCommandLine(n)
        ' GetCommandLine returns Nothing when there are no arguments, so the count is checked
        ' before args is indexed; the array is 1-based and extra arguments are ignored.
        If n < 2 Then
            Console.WriteLine(VERSION_BOTH)
            Console.WriteLine("Usage: HttpDownload <http or ftp URL> <local file name>")
            Exit Sub
        End If
        localFilename = args(2)
        verbose = 1
        fso = CreateObject("Scripting.FileSystemObject")
        GarlaRexMain = CreateObject(GARLAREX_API)

        Dim url = ""
        ' Each character with a code above 127 becomes % plus its hexadecimal code, e.g. AscW 233
        ' gives %E9; ASCII characters pass through unchanged.
        For Each c In AnsiToUtf8(args(1))
            url = url & If(AscW(c) > 127, "%" & Hex(AscW(c)), CStr(c))
        Next
        Dim isFtp = LCase(Left(url, 4)) = "ftp:"
        GarlaRexMain.SetConsoleTitle(If(isFtp, VERSION_FTP, VERSION_HTTP))

        Dim request = Net.WebRequest.Create(url)
        request.Method = If(isFtp, Net.WebRequestMethods.Ftp.GetFileSize, "HEAD")
        Using response = request.GetResponse()
            ' ContentLength is -1 when the server reports no length; onRun then skips its progress
            ' text because it requires a positive size.
            ftpFileSize = response.ContentLength
        End Using

        ' The progress task: its local storage is the polling interval in ms.
        GarlaRexMain.get_AddTask(GarlaRexMain.CreateTaskQueueObject(1), 500)
        ' DownloadFile blocks until the file is fully written, while the task added above polls
        ' the partial file.
        Call New Net.WebClient().DownloadFile(url, localFilename)
    End Sub

    ''' <summary>
    ''' Splits Command() into at most MaxArgs arguments at spaces and tabs. For a "b c" d, n is 3 and
    ''' the arguments are a, b c and d.
    ''' </summary>
    Public Function GetCommandLine(ByRef n As Long, Optional ByVal MaxArgs As Long = 10) As Array
        Dim DoubleQuoteCount As Object
        Dim c As Object
        Dim i As Object
        ' Slot 0 is never filled; arguments go in 1 to MaxArgs, and the array is trimmed to
        ' ArgCount at the end.
        Dim Args(MaxArgs) As Object
        Dim LoopTimes As Object
        Dim InputString As Object
        Dim ArgCount As Object
        Dim fInArgument As Object
        ArgCount = 0
        InputString = Command()
        LoopTimes = Len(InputString)
        DoubleQuoteCount = 0
        fInArgument = False
        For i = 1 To LoopTimes
            c = Mid(InputString, i, 1)
            If c = Chr(34) Then
                DoubleQuoteCount = DoubleQuoteCount + 1
            End If
            ' A character joins the current argument if it is not a blank, or while exactly one
            ' quote has been seen. For "b c", the opening quote makes the count 1 so the inner
            ' space is kept; the closing quote makes it 2, so the next space ends the argument and
            ' resets the count.
            If ((((c <> " ")) And ((c <> vbTab))) Or ((DoubleQuoteCount > 0) And (DoubleQuoteCount < 2))) Then
                If Not fInArgument Then
                    ' Once MaxArgs arguments are stored, the first character of another argument
                    ' stops the scan.
                    If (ArgCount = MaxArgs) Then
                        Exit For
                    End If
                    ArgCount = ArgCount + 1
                    fInArgument = True
                End If
                ' Quote characters switch quoting but are dropped from the stored text.
                Args(ArgCount) = Args(ArgCount) & Replace(c, Chr(34), "")
            Else
                fInArgument = False
                DoubleQuoteCount = 0
            End If

        Next i
        If ArgCount > 0 Then
            ReDim Preserve Args(ArgCount)
            GetCommandLine = Args
        Else
            GetCommandLine = Nothing
        End If
        n = ArgCount
    End Function
    ''' <summary>
    ''' Code executed during script execution
    ''' </summary>
    ''' <returns>0 to terminate the script, none 0 to continue</returns>
    Function GarlaRexMain_onRun(ByVal timeout) As Integer Handles GarlaRexMain.onRun
        ' Sleeping first limits title updates to one per interval.
        Threading.Thread.Sleep(timeout)
        ' Until DownloadFile creates the file there is nothing to measure, so polling simply
        ' continues.
        If Not (fso.FileExists(localFilename)) Then
            Return 1
        End If
        If ftpFile Is Nothing Then
            ftpFile = fso.GetFile(localFilename)
        End If
        ' Size is read again on every run, so the cached object reports current growth.
        Dim ftpCurrentFileSize = ftpFile.Size()
        ' Example: 512000 of 1024000 bytes shows 500/1,000 (50%); Fix truncates, so 49.9 percent
        ' shows 49. Main sets verbose to 1, which selects the title; 0 writes the same text into
        ' the hwndFlash window.
        If (ftpFileSize > 0) And (verbose = 1) Then
            GarlaRexMain.SetConsoleTitle("FTP downloading in progress: " & FormatNumber(ftpCurrentFileSize / 1024, 0) & _
                                         "/" & FormatNumber(ftpFileSize / 1024, 0) & " (" & _
                                         Fix((ftpCurrentFileSize / ftpFileSize) * 100) & _
                                         "%) KBytes downloaded")
        ElseIf (ftpFileSize > 0) And (verbose = 0) Then
            Threading.Thread.Sleep(10)
            GarlaRexMain.SetWindowText(hwndFlash, FormatNumber(ftpCurrentFileSize / 1024, 0) & _
                                       "/" & FormatNumber(ftpFileSize / 1024, 0) & " (" & _
                                       Fix((ftpCurrentFileSize / ftpFileSize) * 100) & _
                                       "%) KBytes downloaded")
        End If
        ' Both exits return 1.
        Return 1
    End Function

    ''' <summary>
    ''' Replaces each listed single character with a two-character sequence starting with Chr(195),
    ''' before Main percent-encodes every resulting character above 127; unlisted characters stay as
    ''' they are.
    ''' </summary>
    Public Function AnsiToUtf8(ByVal url) As String
        Dim newUrl As String
        newUrl = Replace(url, Chr(224), Chr(195) & Chr(160))
        newUrl = Replace(newUrl, Chr(225), Chr(195) & Chr(161))
        newUrl = Replace(newUrl, Chr(226), Chr(195) & Chr(162))
        newUrl = Replace(newUrl, Chr(227), Chr(195) & Chr(163))
        newUrl = Replace(newUrl, Chr(228), Chr(195) & Chr(164))
        newUrl = Replace(newUrl, Chr(229), Chr(195) & Chr(165))
        newUrl = Replace(newUrl, Chr(230), Chr(195) & Chr(166))
        newUrl = Replace(newUrl, Chr(231), Chr(195) & Chr(167))
        newUrl = Replace(newUrl, Chr(232), Chr(195) & Chr(168))
        newUrl = Replace(newUrl, Chr(233), Chr(195) & Chr(169))
        newUrl = Replace(newUrl, Chr(234), Chr(195) & Chr(170))
        newUrl = Replace(newUrl, Chr(235), Chr(195) & Chr(171))
        newUrl = Replace(newUrl, Chr(236), Chr(195) & Chr(172))
        newUrl = Replace(newUrl, Chr(237), Chr(195) & Chr(173))
        newUrl = Replace(newUrl, Chr(238), Chr(195) & Chr(174))
        newUrl = Replace(newUrl, Chr(239), Chr(195) & Chr(175))
        newUrl = Replace(newUrl, Chr(240), Chr(195) & Chr(176))
        newUrl = Replace(newUrl, Chr(241), Chr(195) & Chr(177))
        newUrl = Replace(newUrl, Chr(242), Chr(195) & Chr(178))
        newUrl = Replace(newUrl, Chr(243), Chr(195) & Chr(179))
        newUrl = Replace(newUrl, Chr(244), Chr(195) & Chr(180))
        newUrl = Replace(newUrl, Chr(245), Chr(195) & Chr(181))
        newUrl = Replace(newUrl, Chr(246), Chr(195) & Chr(182))
        newUrl = Replace(newUrl, Chr(247), Chr(195) & Chr(183))
        newUrl = Replace(newUrl, Chr(248), Chr(195) & Chr(184))
        newUrl = Replace(newUrl, Chr(249), Chr(195) & Chr(185))
        newUrl = Replace(newUrl, Chr(250), Chr(195) & Chr(186))
        newUrl = Replace(newUrl, Chr(251), Chr(195) & Chr(187))
        newUrl = Replace(newUrl, Chr(252), Chr(195) & Chr(188))
        newUrl = Replace(newUrl, Chr(253), Chr(195) & Chr(189))
        newUrl = Replace(newUrl, Chr(254), Chr(195) & Chr(190))
        newUrl = Replace(newUrl, Chr(255), Chr(195) & Chr(191))
        ' Chr(195) and every second byte, all below 192, are never sources, so later replacements
        ' do not rewrite earlier output and the order of calls does not matter.
        newUrl = Replace(newUrl, Chr(196), Chr(195) & Chr(132))
        newUrl = Replace(newUrl, Chr(194), Chr(195) & Chr(130))
        newUrl = Replace(newUrl, Chr(199), Chr(195) & Chr(135))
        newUrl = Replace(newUrl, Chr(202), Chr(195) & Chr(138))
        newUrl = Replace(newUrl, Chr(203), Chr(195) & Chr(139))
        newUrl = Replace(newUrl, Chr(206), Chr(195) & Chr(142))
        newUrl = Replace(newUrl, Chr(207), Chr(195) & Chr(143))
        newUrl = Replace(newUrl, Chr(212), Chr(195) & Chr(148))
        newUrl = Replace(newUrl, Chr(214), Chr(195) & Chr(150))
        newUrl = Replace(newUrl, Chr(219), Chr(195) & Chr(155))
        newUrl = Replace(newUrl, Chr(220), Chr(195) & Chr(156))

        Return newUrl
    End Function
End Module
