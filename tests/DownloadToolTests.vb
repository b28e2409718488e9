Imports System.Diagnostics
Imports System.IO
Imports System.Net.Http

' Starts the example site as example/run does, and stops both servers by pid when the tests end.
Public Class ExampleSite
    Implements IDisposable

    ''' <summary>
    ''' xUnit shares one fixture across the test class, so a single HttpClient serves every request.
    ''' </summary>
    Public ReadOnly Client As New HttpClient()
    ''' <summary>
    ''' Holds both started processes so that Dispose can stop them, even when startup fails.
    ''' </summary>
    Private ReadOnly Servers As New List(Of Process)

    Public Sub New()
        ' The example folder is found four levels above the test binaries.
        Dim ExampleDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "example"))
        Servers.Add(Process.Start(New ProcessStartInfo("fastcgi-mono-server4", "/applications=/:. /socket=tcp:127.0.0.1:9000") With {.WorkingDirectory = ExampleDir, .UseShellExecute = False}))
        Servers.Add(Process.Start(New ProcessStartInfo("nginx", "-p """ + ExampleDir + """ -c nginx.conf") With {.WorkingDirectory = ExampleDir, .UseShellExecute = False}))
        ' Startup polls for up to 60 seconds because the servers accept connections some time
        ' after Process.Start returns.
        Dim Deadline As Date = Date.Now.AddSeconds(60)
        Do
            Try
                ' Any response counts as ready, even an error status, since only a thrown
                ' exception keeps polling.
                Client.GetAsync(Url("text=&name=a&ext=txt")).Result.Dispose()
                Exit Do
            Catch ex As Exception When Date.Now < Deadline
                Threading.Thread.Sleep(500)
            Catch
                Dispose()
                Throw
            End Try
        Loop
    End Sub

    Public Shared Function Url(ByVal parQuery As String) As String
        Return "http://127.0.0.1:8080/download.aspx?" + parQuery
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Server As Process In Servers
            If Not Server.HasExited Then Server.Kill()
            ' WaitForExit blocks until each process has ended, whether it was killed or had
            ' already stopped.
            Server.WaitForExit()
        Next
    End Sub

End Class

Public Class DownloadToolTests
    Implements IClassFixture(Of ExampleSite), IDisposable

    Private ReadOnly Site As ExampleSite
    ''' <summary>
    ''' xUnit builds the class once per test, so each test gets a fresh random temp folder, and
    ''' Dispose deletes it with its contents.
    ''' </summary>
    Private ReadOnly FileDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New(ByVal parSite As ExampleSite)
        Site = parSite
        Directory.CreateDirectory(FileDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(FileDir, True)
    End Sub

    Private Function GetResponse(ByVal parQuery As String) As HttpResponseMessage
        Return Site.Client.GetAsync(ExampleSite.Url(parQuery)).Result
    End Function

    Private Function Disposition(ByVal parResponse As HttpResponseMessage) As String
        ' GetValues throws when the header is absent.
        Return String.Join(",", parResponse.Content.Headers.GetValues("Content-Disposition"))
    End Function

    ''' <summary>
    ''' Writes three fixed bytes, including 0 and 255, and returns the full path escaped for use as
    ''' a query value.
    ''' </summary>
    Private Function WriteFile(ByVal parName As String) As String
        Dim FilePath As String = Path.Combine(FileDir, parName)
        File.WriteAllBytes(FilePath, New Byte() {0, 1, 255})
        Return Uri.EscapeDataString(FilePath)
    End Function

    <Fact>
    Public Sub FileByPathKeepsItsName()
        Dim Response As HttpResponseMessage = GetResponse("file=" + WriteFile("a b.txt"))
        Assert.Equal(New Byte() {0, 1, 255}, Response.Content.ReadAsByteArrayAsync().Result)
        Assert.Equal("Application/octet-stream", Response.Content.Headers.ContentType.MediaType)
        ' The file's own name is percent-encoded, so its space becomes %20 inside the quotes.
        Assert.Equal("attachment; filename=""a%20b.txt""", Disposition(Response))
    End Sub

    <Fact>
    Public Sub FileUnderAnotherNameIsUrlPathEncoded()
        Dim Response As HttpResponseMessage = GetResponse("file=" + WriteFile("a.bin") + "&name=" + Uri.EscapeDataString("報告.txt"))
        Assert.Equal(New Byte() {0, 1, 255}, Response.Content.ReadAsByteArrayAsync().Result)
        ' The name parameter replaces a.bin, and its non-ASCII characters appear as UTF-8 bytes in
        ' lowercase percent-encoding.
        Assert.Equal("attachment; filename=""%e5%a0%b1%e5%91%8a.txt""", Disposition(Response))
    End Sub

    <Fact>
    Public Sub ByteArrayTakesTypeFromExtension()
        ' The extension is sent in upper case, yet the type still resolves to application/pdf
        ' while the header keeps the case as sent.
        Dim Response As HttpResponseMessage = GetResponse("text=" + Uri.EscapeDataString("報告 1") + "&name=report&ext=PDF")
        Assert.Equal("報告 1", Response.Content.ReadAsStringAsync().Result)
        Assert.Equal("application/pdf", Response.Content.Headers.ContentType.MediaType)
        Assert.Equal("attachment; filename=""report.PDF""", Disposition(Response))
    End Sub

    <Fact>
    Public Sub MissingFileThrowsBeforeTheResponse()
        Dim Response As HttpResponseMessage = GetResponse("file=" + Uri.EscapeDataString(Path.Combine(FileDir, "none.txt")))
        ' A missing file gives status 500 with the message in the body and no attachment header.
        Assert.Equal(500, CInt(Response.StatusCode))
        Assert.Contains("下載路徑的檔案不存在。", Response.Content.ReadAsStringAsync().Result)
        Assert.False(Response.Content.Headers.Contains("Content-Disposition"))
    End Sub

End Class
