Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

Public Class HttpDownloadTests

    <Fact>
    Public Sub DownloadsAFileNamedWithAnAccent()
        ' VB array bounds are inclusive, so this holds 300001 bytes, and seed 7 makes the content
        ' repeatable.
        Dim content(300000) As Byte
        Call New Random(7).NextBytes(content)
        ' Binding to port 0 lets the system choose a free port, which is then released for the
        ' HttpListener.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim server As New Thread(
            Sub()
                Try
                    While True
                        Dim context = listener.GetContext()
                        ' The downloader percent-encodes the accented character, so the path is
                        ' unescaped before it is compared.
                        If Uri.UnescapeDataString(context.Request.Url.AbsolutePath) = "/café.bin" Then
                            context.Response.ContentLength64 = content.Length
                            ' HEAD gets only the length, which the downloader reads as the total
                            ' size, while GET also gets the body.
                            If context.Request.HttpMethod = "GET" Then context.Response.OutputStream.Write(content, 0, content.Length)
                        Else
                            context.Response.StatusCode = 404
                        End If
                        ' Closing the listener makes GetContext throw, which ends the loop.
                        context.Response.Close()
                    End While
                Catch stopped As HttpListenerException
                End Try
            End Sub) With {.IsBackground = True}
        server.Start()
        Dim local = Path.Combine(NewTempFolder(), "downloaded file.bin")

        Try
            ' The quotes keep the space in the local file name within a single argument.
            Run("HttpDownload.exe", """http://127.0.0.1:" & port & "/café.bin"" """ & local & """")
        Finally
            listener.Close()
        End Try

        Assert.Equal(content, File.ReadAllBytes(local))
    End Sub

    <Fact>
    Public Sub PrintsUsageWithoutArguments()
        Dim output = Run("HttpDownload.exe", "")

        Assert.Contains("Simple Http/Ftp Downloader - version 2.7", output)
        Assert.Contains("Usage:", output)
    End Sub

    <Fact>
    Public Sub AnsiToUtf8WritesAnAccentedLetterAsItsUtf8Bytes()
        Assert.Equal("caf" & Chr(195) & Chr(169), HttpDownload.ModuleMain.AnsiToUtf8("caf" & Chr(233)))
    End Sub

End Class
