''' <summary>
''' The page and table layout of an exported report, read from its XML layout file.
''' </summary>
Public Class XMLReportProperties
    Public Property LeftMargin As Integer
    Public Property RightMargin As Integer
    Public Property PageSize As String
    Public Property ReportTitle As String
    Public Property strColumnHeadingsarray As String()
    Public Property strColumnWidthsarray As String()
    Public Property HeadingLevel As Integer
    Public Property HeadingFontSize As Integer
    Public Property HeadingFontWeight As Integer
    Public Property Font As String
    Public Property FooterFontSize As Integer
    Public Property FooterFontWeight As Integer
    Public Property Orientation As Integer
End Class
