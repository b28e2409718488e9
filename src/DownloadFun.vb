' Maps a file path's extension, compared case-insensitively, to the content-type string sent with
' a download. DownloadTool uses it when sending a byte array, where no file on disk is involved.
Imports System.IO

Public Class DownloadFun

    '取得檔案的ContentType
    Public Shared Function GetContentType(ByVal parFullPath As String) As String
        Dim FileExtension As String = System.IO.Path.GetExtension(parFullPath)

        Dim ContentType As String = ""
        ' The extension keeps its leading dot, so "Report.PDF" gives ".pdf" and then
        ' "application/pdf". A path with no extension gives an empty string and falls through to
        ' text/plain.
        Select Case FileExtension.ToLower
            Case ".htm", ".html"   'application/shlp, text/x-setext 舊的defacto標準
                ContentType = "text/HTML"
            Case ".doc", ".rtf"  'application/msword, application/rtf
                ContentType = "Application/msword"
            Case ".csv", ".xls" 'application/msexcel, application/x-msexcel, application/vnd.ms-excel
                ContentType = "Application/x-msexcel"
            Case ".mht"
                ContentType = "message/rfc822"
            Case ".pdf"
                ContentType = "application/pdf"

            Case Else
                ContentType = "text/plain"

        End Select
        GetContentType = ContentType
    End Function

End Class
