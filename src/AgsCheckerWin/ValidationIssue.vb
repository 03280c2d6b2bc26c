''' <summary>
''' Holds one reported finding. Every text property starts as an empty string and LineNumber starts
''' at 0. Severity is stored as text, not as Sev.
''' </summary>
Public Class ValidationIssue
    Public Property FormatName As String = ""
    Public Property Severity As String = ""
    Public Property RuleRef As String = ""
    Public Property GroupName As String = ""
    Public Property LineNumber As Integer = 0
    Public Property FieldName As String = ""
    Public Property Message As String = ""
    Public Property CellValue As String = ""
    Public Property SourcePath As String = ""
End Class
