''' <summary>
''' The modules of the site.
''' </summary>
Public Class Constants
    Public Enum MODULE_LIST
        REPORT
    End Enum
End Class

''' <summary>
''' The report types; each stands for the module folder that its exports write under.
''' </summary>
Public Class EnumSetting
    Public Enum ReportType
        SiteView = 105
    End Enum
End Class

''' <summary>
''' The databases that stored procedure names are qualified with.
''' </summary>
Public Class Catalog
    Public Const HighriseReports As String = "HighriseReports"
End Class
