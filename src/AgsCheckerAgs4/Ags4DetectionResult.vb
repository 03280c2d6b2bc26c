''' <summary>
''' What Ags4Validator.Detect found: whether the file has the AGS 4 row structure, the TRAN_AGS
''' version it declares ("" when none) and why.
''' </summary>
Public NotInheritable Class Ags4DetectionResult
    Public Property IsAgs4 As Boolean
    Public Property DeclaredVersion As String = ""
    Public Property Reason As String = ""
End Class
