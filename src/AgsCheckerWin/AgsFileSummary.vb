''' <summary>
''' The report's summary of one checked file, AGS 3.1 or AGS 4.
''' </summary>
Public Class AgsFileSummary
    Public Property FilePath As String = ""
    Public Property FormatName As String = ""
    Public Property AgsVersion As String = ""
    Public Property ProjId As String = ""
    Public Property ProjName As String = ""
    Public Property Boreholes As Integer
    Public Property TotalLines As Integer
    Public Property TotalGroups As Integer
End Class
