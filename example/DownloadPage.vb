' download.aspx: ?file=PATH, ?file=PATH&name=NAME, or ?text=TEXT&name=NAME&ext=EXT
Public Class DownloadPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The file parameter picks the mode: absent means text content, present without name keeps the
    ''' file's own name, and present with name renames it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim FilePath As String = Request.QueryString("file")
        Dim FileName As String = Request.QueryString("name")
        If FilePath Is Nothing Then
            DownloadTool.DownloadFile(System.Text.Encoding.UTF8.GetBytes(Request.QueryString("text")), FileName, Request.QueryString("ext"))
        ElseIf FileName Is Nothing Then
            DownloadTool.DownloadFile(FilePath)
        Else
            ' In this overload the name comes before the path.
            DownloadTool.DownloadFile(Me, FileName, FilePath)
        End If
    End Sub

End Class
