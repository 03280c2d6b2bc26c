''' <summary>
''' One finding of the AGS 4 validator. Text fields start empty.
''' </summary>
Public NotInheritable Class Ags4Issue
    Public Property Severity As String = ""
    Public Property RuleRef As String = ""
    Public Property GroupName As String = ""
    Public Property LineNumber As Integer
    Public Property FieldName As String = ""
    Public Property Message As String = ""
    Public Property CellValue As String = ""
End Class
