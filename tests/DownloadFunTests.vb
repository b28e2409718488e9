''' <summary>
''' Checks that DownloadFun.GetContentType maps a path's extension to a content type regardless of
''' its case or directory, and falls back to text/plain for unlisted or missing extensions.
''' </summary>
Public Class DownloadFunTests

    <Theory>
    <InlineData("a.htm", "text/HTML")>
    <InlineData("a.html", "text/HTML")>
    <InlineData("a.doc", "Application/msword")>
    <InlineData("a.rtf", "Application/msword")>
    <InlineData("a.csv", "Application/x-msexcel")>
    <InlineData("a.xls", "Application/x-msexcel")>
    <InlineData("a.mht", "message/rfc822")>
    <InlineData("/files/a.pdf", "application/pdf")>
    <InlineData("Report.PDF", "application/pdf")>
    <InlineData("a.zip", "text/plain")>
    <InlineData("README", "text/plain")>
    Public Sub GetContentTypeByExtension(ByVal parPath As String, ByVal parContentType As String)
        Assert.Equal(parContentType, DownloadFun.GetContentType(parPath))
    End Sub

End Class
