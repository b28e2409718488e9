' Sends a file to the browser as an attachment, either read from disk or taken from a byte array.
' The short overloads supply the current handler as the page, and for disk files the file name,
' then forward to a full overload. The full overloads reset the response, set headers, write the
' bytes and end the response.
Imports System.IO

Public Class DownloadTool


    '下載路徑為實體檔案
    Public Shared Sub DownloadFile(ByVal parFilePath As String)
        ' The current HTTP handler is passed where a Page is expected, so the request must be
        ' served by a Page.
        DownloadFile(System.Web.HttpContext.Current.Handler, Path.GetFileName(parFilePath), parFilePath)
    End Sub


    Public Shared Sub DownloadFile(ByRef parWebPage As System.Web.UI.Page, ByVal parFilePath As String)
        DownloadFile(parWebPage, Path.GetFileName(parFilePath), parFilePath)
    End Sub


    '下載路徑為實體檔案
    Public Shared Sub DownloadFile(ByRef parWebPage As System.Web.UI.Page, ByVal FileNameWhenUserDownload As String, ByVal parFilePath As String)

        ' A missing file raises an exception before any response header is changed.
        If Not System.IO.File.Exists(parFilePath) Then
            Throw New Exception("下載路徑的檔案不存在。")
        Else
            With parWebPage
                .Response.ClearHeaders()
                .Response.Clear()    '清除緩衝區內容
                .Response.Expires = 0
                .Response.Buffer = True
                .Response.Charset = "utf-8"
                .Response.ContentEncoding = System.Text.Encoding.UTF8
                .Response.AddHeader("Accept-Language", "zh-tw")
                ' The name is URL-path encoded so that non-ASCII names survive in the header; for
                ' example, a space becomes %20.
                .Response.AddHeader("content-disposition", "attachment; filename=""" + System.Web.HttpUtility.UrlPathEncode(FileNameWhenUserDownload) + """")
                .Response.ContentType = "Application/octet-stream"

                Dim FileByte As Byte() = System.IO.File.ReadAllBytes(parFilePath)
                .Response.BinaryWrite(FileByte)    '寫文件內容
                .Response.Flush()
                .Response.Close()
                ' End stops the rest of the request, so caller code after a download call does not
                ' run.
                .Response.End()    '將寫在緩衝區內容輸出到頁面
            End With
        End If
    End Sub

    '下載這byte array
    Public Shared Sub DownloadFile(ByRef parWebPage As System.Web.UI.Page, ByVal parFile As Byte(), ByVal parFileName As String, ByVal parFileExtension As String)
        With parWebPage
            .Response.ClearHeaders()
            .Response.Clear()    '清除緩衝區內容
            .Response.Expires = 0
            .Response.Buffer = True
            .Response.Charset = "utf-8"
            .Response.ContentEncoding = System.Text.Encoding.UTF8
            .Response.AddHeader("Accept-Language", "zh-tw")
            ' The extension is passed without its dot: ("report", "pdf") gives report.pdf, which
            ' maps to application/pdf.
            .Response.AddHeader("content-disposition", "attachment; filename=""" + System.Web.HttpUtility.UrlPathEncode(parFileName + "." + parFileExtension) + """")
            .Response.ContentType = DownloadFun.GetContentType(parFileName + "." + parFileExtension)
            .Response.BinaryWrite(parFile)    '寫文件內容
            .Response.Flush()
            .Response.Close()
            .Response.End()    '將寫在緩衝區內容輸出到頁面
        End With
    End Sub

    '下載這byte array
    Public Shared Sub DownloadFile(ByVal parFile As Byte(), ByVal parFileName As String, ByVal parFileExtension As String)
        DownloadFile(System.Web.HttpContext.Current.Handler, parFile, parFileName, parFileExtension)
    End Sub

End Class
