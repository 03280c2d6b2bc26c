''' <summary>
''' Defines the severity levels and a fixed catalog of validation rules, each with a code, default
''' severity, title and description. Other code looks a rule up by its key to get its default
''' severity, and turns a severity into the uppercase label used in output. The catalog is a
''' case-insensitive dictionary built once when the module is first used, and nothing in this file
''' changes it afterwards. Unknown rule codes fall back to a severity the caller chooses.
''' </summary>
Public Enum Sev
    [Error] = 0
    Warning = 1
    Info = 2
End Enum

''' <summary>
''' Describes one rule. Only DefaultSeverity is read by the code in this file; Title and Description
''' are descriptive text.
''' </summary>
Public Class RuleDef
    Public Property Code As String
    Public Property DefaultSeverity As Sev
    Public Property Title As String
    Public Property Description As String
End Class

''' <summary>
''' Holds the shared catalog and the helpers that read it; being a Module, its members are reached
''' without qualification.
''' </summary>
Public Module RuleCatalog

    ''' <summary>
    ''' Keys are compared with OrdinalIgnoreCase, so "rule 18b" finds "Rule 18b", but the dash in
    ''' "Rule 21–23" must be the same character for a match. Lookups go by the key, not by the Code
    ''' property. A duplicate key in this initializer would throw when the module is first loaded.
    ''' </summary>
    Public ReadOnly Rules As New Dictionary(Of String, RuleDef)(StringComparer.OrdinalIgnoreCase) From {
        {"Version", New RuleDef With {.Code = "Version", .DefaultSeverity = Sev.Error,
         .Title = "Invalid / Unsupported AGS Version",
         .Description = "File must declare AGS version 3.x in **PROJ (e.g., ""3"", ""3.1"")."}},
        {"Rule 1", New RuleDef With {.Code = "Rule 1", .DefaultSeverity = Sev.Error,
         .Title = "ASCII only",
         .Description = "Only ASCII bytes permitted."}},
        {"Rule 4", New RuleDef With {.Code = "Rule 4", .DefaultSeverity = Sev.Error,
         .Title = "Missing HEADINGS",
         .Description = "Group must have HEADINGS immediately after the group line."}},
        {"Rule 10/22", New RuleDef With {.Code = "Rule 10/22", .DefaultSeverity = Sev.Error,
         .Title = "Invalid group name",
         .Description = "Standard or non-standard group token invalid."}},
        {"Rule 12", New RuleDef With {.Code = "Rule 12", .DefaultSeverity = Sev.Error,
         .Title = "Line too long",
         .Description = "Lines must not exceed 240 chars unless continued per spec."}},
        {"Rule 13", New RuleDef With {.Code = "Rule 13", .DefaultSeverity = Sev.Error,
         .Title = "Continuation comma",
         .Description = "Continued HEADINGS/UNITS lines must end with comma."}},
        {"Rule 14/17", New RuleDef With {.Code = "Rule 14/17", .DefaultSeverity = Sev.Error,
         .Title = "Column count mismatch",
         .Description = "Data row column count must match HEADINGS."}},
        {"Rule 17", New RuleDef With {.Code = "Rule 17", .DefaultSeverity = Sev.Error,
         .Title = "Too many headings",
         .Description = "Max 60 headings."}},
        {"Rule 18", New RuleDef With {.Code = "Rule 18", .DefaultSeverity = Sev.Error,
         .Title = "Missing <UNITS>",
         .Description = "Groups that need units must provide <UNITS> lines."}},
        {"Rule 18a", New RuleDef With {.Code = "Rule 18a", .DefaultSeverity = Sev.Error,
         .Title = "UNITS continuation comma",
         .Description = "Continued UNITS lines must end with comma."}},
        {"Rule 18b", New RuleDef With {.Code = "Rule 18b", .DefaultSeverity = Sev.Warning,
         .Title = "Unit not defined",
         .Description = "Unit used in data but not defined in **UNIT group."}},
        {"Rule 19", New RuleDef With {.Code = "Rule 19", .DefaultSeverity = Sev.Error,
         .Title = "Missing **PROJ",
         .Description = "Required group missing."}},
        {"Rule 20", New RuleDef With {.Code = "Rule 20", .DefaultSeverity = Sev.Error,
         .Title = "Missing **ABBR",
         .Description = "Required group missing."}},
        {"Rule 21–23", New RuleDef With {.Code = "Rules 21–23", .DefaultSeverity = Sev.Error,
         .Title = "Non-standard headings/groups without **DICT",
         .Description = "DICT is required if non-standard used."}},
        {"Rule 22", New RuleDef With {.Code = "Rule 22", .DefaultSeverity = Sev.Error,
         .Title = "Invalid non-standard group",
         .Description = "Must match **? + 1–4 letters."}},
        {"Rule 23", New RuleDef With {.Code = "Rule 23", .DefaultSeverity = Sev.Error,
         .Title = "Invalid non-standard heading",
         .Description = "Must match *? + up to 9 [A-Z0-9_]."}},
        {"Rule 24", New RuleDef With {.Code = "Rule 24", .DefaultSeverity = Sev.Error,
         .Title = "FILE 8.3",
         .Description = "Filenames must be 8.3 (one dot; name≤8, ext≤3)."}},
        {"Rule 6a", New RuleDef With {.Code = "Rule 6a", .DefaultSeverity = Sev.Error,
         .Title = "First-field rule",
         .Description = "**PROJ must start *PROJ_ID; most others *HOLE_ID."}},
        {"Rule 6b", New RuleDef With {.Code = "Rule 6b", .DefaultSeverity = Sev.Error,
         .Title = "Key uniqueness",
         .Description = "IDs must be unique within the group."}},
        {"Rule 6c", New RuleDef With {.Code = "Rule 6c", .DefaultSeverity = Sev.Error,
         .Title = "Parent reference missing",
         .Description = "*HOLE_ID must exist in **HOLE."}},
        {"Key-Unique", New RuleDef With {.Code = "Key-Unique", .DefaultSeverity = Sev.Error,
         .Title = "Composite key duplicate",
         .Description = "Key headings combination must be unique per group."}}
    }

    ''' <summary>
    ''' Looks the code up in Rules and returns that rule's default severity, or the fallback when it
    ''' is not there. For example, "Rule 18b" gives Warning, while "Rule 99" gives Error unless
    ''' another fallback is passed. A Nothing code makes TryGetValue throw rather than fall back.
    ''' </summary>
    Public Function ResolveSeverity(ruleCode As String, Optional fallback As Sev = Sev.Error) As Sev
        Dim r As RuleDef = Nothing
        If Rules.TryGetValue(ruleCode, r) Then Return r.DefaultSeverity
        Return fallback
    End Function

    ''' <summary>
    ''' Any value other than Error or Warning maps to "INFO", including integers cast to Sev that
    ''' have no named member.
    ''' </summary>
    Public Function SevToString(s As Sev) As String
        Select Case s
            Case Sev.Error : Return "ERROR"
            Case Sev.Warning : Return "WARNING"
            Case Else : Return "INFO"
        End Select
    End Function

End Module
