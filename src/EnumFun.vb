''' <summary>
''' Declares two content-type values, plain and HTML, numbered 0 and 1.
''' </summary>
Public Class EnumFun
    Public Enum ContentType As Integer
        plain
        HTML
    End Enum
End Class
