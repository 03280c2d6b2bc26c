' Builds ValidationIssue objects from either a text severity or a Sev value. The Sev overload
' turns the enum into an upper-case label through SevToString and forwards every other argument
' unchanged to the text overload, which is the only place an issue is constructed, so both paths
' produce the same shape.
Option Strict On

''' <summary>
''' Centralised <see cref="ValidationIssue"/> construction so that all
''' validation checks produce consistently shaped issues.
''' </summary>
''' <remarks>
''' Pass the path of the checked file as <paramref name="src"/>.
''' </remarks>
Public Module IssueFactory

    Public Function MakeIssue(sev   As String,
                              ruleRef As String,
                              grp    As String,
                              line   As Integer,
                              fieldName    As String,
                              msg    As String,
                              value  As String,
                              src  As String) As ValidationIssue
        ' Each string argument that is Nothing becomes String.Empty, so text fields on the
        ' returned issue are never Nothing; an empty string passes through as is, and the line
        ' number is stored without any range check.
        Return New ValidationIssue With {
            .Severity = If(sev, String.Empty),
            .RuleRef = If(ruleRef, String.Empty),
            .GroupName = If(grp, String.Empty),
            .LineNumber = line,
            .FieldName = If(fieldName, String.Empty),
            .Message = If(msg, String.Empty),
            .CellValue = If(value, String.Empty),
            .SourcePath = If(src, String.Empty)
        }
    End Function

    ''' <summary>
    ''' Typed-Severity overload.
    ''' </summary>
    Public Function MakeIssue(sevEnum  As Sev,
                              ruleRef  As String,
                              grp      As String,
                              line     As Integer,
                              fieldName      As String,
                              msg      As String,
                              value    As String,
                              src    As String) As ValidationIssue
        Return MakeIssue(SevToString(sevEnum), ruleRef, grp, line, fieldName, msg, value, src)
    End Function


    Private Function SevToString(s As Sev) As String
        Select Case s
            Case Sev.Error : Return "ERROR"
            Case Sev.Warning : Return "WARNING"
            ' Case Else maps Info and also any out-of-range value, e.g. CType(5, Sev), to "INFO",
            ' so the method always returns one of three labels.
            Case Else : Return "INFO"
        End Select
    End Function

    ''' <summary>Severity values for <see cref="MakeIssue(Sev,String,String,Integer,String,String,String,String)"/>.</summary>
    Public Enum Sev
        [Error] = 0
        Warning = 1
        Info = 2
    End Enum
End Module
