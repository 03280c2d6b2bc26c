''' <summary>
''' The report's summary of one AGS 4 file, from Ags4Validator.Analyze.
''' </summary>
Public NotInheritable Class Ags4FileSummary
    Public Property DeclaredVersion As String = ""
    Public Property TotalGroups As Integer
    Public Property TotalLines As Integer
    Public Property ProjectId As String = ""
    Public Property ProjectName As String = ""
    Public Property LocationCount As Integer
End Class
