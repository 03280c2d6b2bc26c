' Checks an AGS 4 data file against the format rules and returns every finding as a list of
' Ags4Issue records. Validate parses the file once through Ags4Parser and runs the physical-row
' and group-structure checks first. It stops early if TRAN_AGS is missing or names an unsupported
' version. Only then does it build an Ags4Schema for that version and run the schema, DICT,
' lookup, related-list and FILE checks. Detect and Analyze reuse the same parse for a quick format
' probe and a summary. All helpers are shared and hold no state, appending to the caller's issue
' list, so issue order follows the order of the checks.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.Collections.Generic

''' <summary>
''' Has only shared members; the private constructor prevents instances.
''' </summary>
Public NotInheritable Class Ags4Validator
    ''' <summary>
    ''' Row descriptors allowed in the first field. This set ignores case, so Rule 3 accepts 'data',
    ''' while the sequence and detection checks compare descriptors exactly.
    ''' </summary>
    Private Shared ReadOnly ValidDescriptors As HashSet(Of String) = New HashSet(Of String)(
        New String() {"GROUP", "HEADING", "UNIT", "TYPE", "DATA"},
        StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Maps a declared TRAN_AGS value to the version key used to pick a schema. "4.1.1" stays as it
    ''' is, "4.2" and "4.2.0" both become "4.2", and anything else, including a blank value, gives
    ''' "" to mean unsupported.
    ''' </summary>
    Public Shared Function NormalizeSupportedVersion(ByVal declaredVersion As String) As String
        If String.Equals(declaredVersion, "4.1.1", StringComparison.OrdinalIgnoreCase) Then Return "4.1.1"
        If String.Equals(declaredVersion, "4.2", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(declaredVersion, "4.2.0", StringComparison.OrdinalIgnoreCase) Then Return "4.2"
        Return ""
    End Function

    ''' <summary>
    ''' Builds the display name used in messages. For example "4.2.0" gives "AGS 4.2", "4.0.4" gives
    ''' "AGS 4.0.4 (unsupported)", and a blank declaration gives plain "AGS 4".
    ''' </summary>
    Public Shared Function FormatNameForVersion(ByVal declaredVersion As String) As String
        Dim version As String = Ags4Validator.NormalizeSupportedVersion(declaredVersion)
        If version <> "" Then Return "AGS " & version
        If declaredVersion <> "" Then Return "AGS " & declaredVersion & " (unsupported)"
        Return "AGS 4"
    End Function

    ''' <summary>
    ''' Quick format probe that does not throw: any parse failure is caught and becomes the Reason
    ''' text, and IsAgs4 is not set in that case.
    ''' </summary>
    Public Shared Function Detect(ByVal path As String) As Ags4DetectionResult
        Dim result As Ags4DetectionResult = New Ags4DetectionResult()
        Try
            Dim document As Ags4Document = Ags4Parser.ParseFile(path)
            ' All four header descriptors must appear among the first eight parsed rows; a file
            ' whose first complete header set starts later is reported as not AGS 4.
            Dim firstRows As List(Of Ags4Row) = document.Rows.Take(8).ToList()
            result.IsAgs4 = firstRows.Any(Function(row) row.Descriptor = "GROUP") AndAlso
                            firstRows.Any(Function(row) row.Descriptor = "HEADING") AndAlso
                            firstRows.Any(Function(row) row.Descriptor = "UNIT") AndAlso
                            firstRows.Any(Function(row) row.Descriptor = "TYPE")
            ' The version is read even when the descriptors are missing, so the caller can still
            ' show what TRAN_AGS declares.
            result.DeclaredVersion = Ags4Validator.FindDeclaredVersion(document)
            result.Reason = If(result.IsAgs4, "AGS 4 row descriptors were detected.", "The required GROUP, HEADING, UNIT and TYPE row descriptors were not detected.")
        Catch ex As Exception
            result.Reason = "The file could not be inspected: " & ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Runs the full check pipeline and returns all issues; a read failure yields a single File
    ''' issue instead of an exception. Structural checks run before the version gate, so even files
    ''' with an unsupported version get their row and group issues reported.
    ''' </summary>
    Public Shared Function Validate(ByVal path As String) As List(Of Ags4Issue)
        Dim issues As List(Of Ags4Issue) = New List(Of Ags4Issue)()
        Dim document As Ags4Document
        Try
            document = Ags4Parser.ParseFile(path)
        Catch ex As Exception
            Ags4Validator.AddIssue(issues, "ERROR", "File", "", 0, "", "The AGS file could not be read: " & ex.Message, "")
            Return issues
        End Try

        ' These two passes need no dictionary, so they run before the version is known.
        Ags4Validator.ValidatePhysicalRows(document, issues)
        Ags4Validator.ValidateGroups(document, issues)

        Dim declaredVersion As String = Ags4Validator.FindDeclaredVersion(document)
        Dim version As String = Ags4Validator.NormalizeSupportedVersion(declaredVersion)
        ' Without a declared version no schema can be chosen, so the remaining checks are skipped
        ' and only the structural issues plus this one are returned.
        If declaredVersion = "" Then
            Ags4Validator.AddIssue(issues, "ERROR", "Version", "TRAN", Ags4Validator.FindTransactionLineNumber(document), "TRAN_AGS", "The AGS version is not declared in TRAN_AGS.", "")
            Return issues
        End If
        If version = "" Then
            Ags4Validator.AddIssue(issues, "ERROR", "Version", "TRAN", Ags4Validator.FindTransactionLineNumber(document), "TRAN_AGS", "This checker supports AGS 4.1.1 and AGS 4.2. The file declares version '" & declaredVersion & "'.", declaredVersion)
            Return issues
        End If

        ' A document with no groups stops here with whatever structural issues were found, before
        ' any schema is loaded.
        If document.Groups.Count = 0 Then Return issues

        Dim formatName As String = Ags4Validator.FormatNameForVersion(declaredVersion)
        Dim schema As Ags4Schema
        Try
            ' The schema is built from the document as well as the version, because groups named
            ' in the file's DICT group also count as defined (see the Rule 9 message). A load
            ' failure becomes one Dictionary issue and ends validation.
            schema = Ags4Schema.ForDocument(document, version)
        Catch ex As Exception
            Ags4Validator.AddIssue(issues, "ERROR", "Dictionary", "", 0, "", "The " & formatName & " standard dictionary could not be loaded: " & ex.Message, "")
            Return issues
        End Try

        ' Schema checks run first; ValidateDictionary and ValidateReferences append to the same
        ' list without reading earlier issues.
        Ags4Validator.ValidateSchema(document, schema, formatName, issues)
        Ags4Validator.ValidateDictionary(document, schema, issues)
        Ags4Validator.ValidateReferences(document, schema, path, issues)
        Return issues
    End Function

    ''' <summary>
    ''' Builds a summary for display. Unlike Validate and Detect, it lets parse exceptions reach the
    ''' caller.
    ''' </summary>
    Public Shared Function Analyze(ByVal path As String) As Ags4FileSummary
        Dim document As Ags4Document = Ags4Parser.ParseFile(path)
        Dim result As Ags4FileSummary = New Ags4FileSummary() With {
            .DeclaredVersion = Ags4Validator.FindDeclaredVersion(document),
            .TotalGroups = document.Groups.Count,
            .TotalLines = document.TotalLines
        }
        Dim proj As Ags4Group = document.FindGroup("PROJ")
        ' The Count test guards the DataRows(0) access; a PROJ group with no data rows leaves the
        ' project fields unset, and only the first PROJ row is ever read.
        If proj IsNot Nothing AndAlso proj.DataRows.Count > 0 Then
            result.ProjectId = Ags4Schema.ValueAt(proj.DataRows(0), proj.HeadingIndex("PROJ_ID"))
            result.ProjectName = Ags4Schema.ValueAt(proj.DataRows(0), proj.HeadingIndex("PROJ_NAME"))
        End If
        Dim loca As Ags4Group = document.FindGroup("LOCA")
        ' Counts every LOCA data row as given, including repeated or blank ones.
        If loca IsNot Nothing Then result.LocationCount = loca.DataRows.Count
        Return result
    End Function

    ''' <summary>
    ''' Checks each line of the parser's output for non-ASCII characters, line endings, parse errors
    ''' and descriptor names, with one issue per line per problem.
    ''' </summary>
    Private Shared Sub ValidatePhysicalRows(ByVal document As Ags4Document, ByVal issues As List(Of Ags4Issue))
        ' Sorted so the Rule 1 issues appear in file order, whatever order the parser stored them
        ' in.
        For Each lineNumber As Integer In document.NonAsciiLines.OrderBy(Function(value) value)
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 1", "", lineNumber, "", "Only ASCII characters are permitted in an AGS4 file.", "")
        Next

        For Each row As Ags4Row In document.Rows
            ' Compared exactly with vbCrLf, so a bare LF or bare CR ending is reported; what the
            ' final line carries depends on the parser.
            If row.LineEnding <> vbCrLf Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 2a", "", row.LineNumber, "", "Each AGS4 row must end with a carriage return and line feed (CRLF).", "")
            End If
            ' A non-blank ParseError is reported as it stands, with the raw row text as the cell
            ' value.
            If row.ParseError <> "" Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 5", "", row.LineNumber, "", row.ParseError, row.RawText)
            End If
            ' Rows with no fields are skipped, since Fields(0) would not exist for them.
            If row.Fields.Count > 0 AndAlso Not Ags4Validator.ValidDescriptors.Contains(row.Descriptor) Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 3", "", row.LineNumber, row.Fields(0), "The first field must be GROUP, HEADING, UNIT, TYPE or DATA.", row.Fields(0))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks each group's structure: repeated group names, GROUP row width, row sequence, repeated
    ''' headings, and that every non-GROUP row is as wide as the HEADING row.
    ''' </summary>
    Private Shared Sub ValidateGroups(ByVal document As Ags4Document, ByVal issues As List(Of Ags4Issue))
        ' Names are grouped without regard to case, so 'LOCA' and 'loca' count as a repeat.
        Dim duplicateGroups = document.Groups.GroupBy(Function(group) group.Name, StringComparer.OrdinalIgnoreCase).Where(Function(grouping) grouping.Count() > 1)
        For Each duplicate In duplicateGroups
            ' The first occurrence is accepted and each later one is reported at its own GROUP
            ' line, so three copies give two issues.
            For Each item As Ags4Group In duplicate.Skip(1)
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 2", item.Name, item.GroupRow.LineNumber, "GROUP", "Each group may occur only once in an AGS4 file.", item.Name)
            Next
        Next

        For Each group As Ags4Group In document.Groups
            ' A GROUP row holds the descriptor and the group name, hence exactly two fields.
            If group.GroupRow.Fields.Count <> 2 Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 4", group.Name, group.GroupRow.LineNumber, "GROUP", "A GROUP row must contain exactly two fields.", group.GroupRow.RawText)
            End If

            Ags4Validator.ValidateGroupSequence(group, issues)

            If group.HeadingRow IsNot Nothing Then
                ' The HEADING row's field count, descriptor included, is the width every other row
                ' in the group must match.
                Dim fieldCount As Integer = group.HeadingRow.Fields.Count
                ' Skip(1) drops the HEADING descriptor. Blank headings are excluded, so several
                ' empty fields do not count as repeats, and a repeated heading is reported once
                ' however often it occurs.
                Dim duplicateHeadings = group.HeadingRow.Fields.Skip(1).GroupBy(Function(value) value, StringComparer.OrdinalIgnoreCase).Where(Function(values) values.Key <> "" AndAlso values.Count() > 1)
                For Each duplicate In duplicateHeadings
                    Ags4Validator.AddIssue(issues, "ERROR", "Rule 7", group.Name, group.HeadingRow.LineNumber, duplicate.Key, "A heading may occur only once in a group.", duplicate.Key)
                Next
                ' The HEADING row is included here and always matches itself; only the GROUP row,
                ' which has its own two-field rule, is excluded.
                For Each row As Ags4Row In group.Rows.Where(Function(item) item.Descriptor <> "GROUP")
                    If row.Fields.Count <> fieldCount Then
                        Ags4Validator.AddIssue(issues, "ERROR", "Rule 4", group.Name, row.LineNumber, row.Descriptor, "The row has " & row.Fields.Count.ToString(CultureInfo.InvariantCulture) & " fields; " & fieldCount.ToString(CultureInfo.InvariantCulture) & " are required by the HEADING row.", row.RawText)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks the fixed GROUP, HEADING, UNIT, TYPE prefix by position, that each header row exists,
    ''' that no non-DATA row follows the first DATA row, and that data exists.
    ''' </summary>
    Private Shared Sub ValidateGroupSequence(ByVal group As Ags4Group, ByVal issues As List(Of Ags4Issue))
        Dim expected As String() = {"GROUP", "HEADING", "UNIT", "TYPE"}
        ' Only as many positions as the group has rows are compared. Each misplaced position is
        ' reported, so GROUP, HEADING, TYPE, DATA gives two issues: TYPE where UNIT belongs and
        ' DATA where TYPE belongs.
        For i As Integer = 0 To Math.Min(group.Rows.Count, expected.Length) - 1
            If group.Rows(i).Descriptor <> expected(i) Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 2b", group.Name, group.Rows(i).LineNumber, group.Rows(i).Descriptor, "Rows must occur in GROUP, HEADING, UNIT, TYPE, DATA order.", group.Rows(i).Descriptor)
            End If
        Next
        ' A Nothing header row is taken to mean the group has no such row, and the issue is placed
        ' at the GROUP line.
        If group.HeadingRow Is Nothing Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 4", group.Name, group.GroupRow.LineNumber, "HEADING", "The group must contain one HEADING row.", "")
        End If
        If group.UnitRow Is Nothing Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 2b", group.Name, group.GroupRow.LineNumber, "UNIT", "The group must contain one UNIT row.", "")
        End If
        If group.TypeRow Is Nothing Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 2b", group.Name, group.GroupRow.LineNumber, "TYPE", "The group must contain one TYPE row.", "")
        End If
        ' Skip(1) passes over the GROUP row. Once a DATA row is seen, each later non-DATA row,
        ' such as a second HEADING, is reported.
        Dim sawData As Boolean = False
        For Each row As Ags4Row In group.Rows.Skip(1)
            If row.Descriptor = "DATA" Then
                sawData = True
            ElseIf sawData Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 2b", group.Name, row.LineNumber, row.Descriptor, "No structural row may occur after the first DATA row in a group.", row.Descriptor)
            End If
        Next
        ' A group with only header rows is an error here, but it still goes through the other
        ' checks.
        If group.DataRows.Count = 0 Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 2", group.Name, group.GroupRow.LineNumber, "DATA", "Each group must contain at least one DATA row.", "")
        End If
    End Sub

    ''' <summary>
    ''' Per-group dictionary checks run only for groups the schema knows that also have a HEADING
    ''' row. An unknown group gets one Rule 9 issue and no further schema checks.
    ''' </summary>
    Private Shared Sub ValidateSchema(ByVal document As Ags4Document, ByVal schema As Ags4Schema, ByVal formatName As String, ByVal issues As List(Of Ags4Issue))
        For Each group As Ags4Group In document.Groups
            Dim definition As Ags4GroupDefinition = Nothing
            If Not schema.Groups.TryGetValue(group.Name, definition) Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 9", group.Name, group.GroupRow.LineNumber, "GROUP", "Group '" & group.Name & "' is not defined in the " & formatName & " dictionary or the file's DICT group.", group.Name)
            ElseIf group.HeadingRow IsNot Nothing Then
                Ags4Validator.ValidateNames(group, definition, schema, formatName, issues)
                Ags4Validator.ValidateDeclaredRows(group, definition, schema, issues)
                Ags4Validator.ValidateRequiredAndKeys(group, definition, issues)
                Ags4Validator.ValidateDataTypes(group, definition, schema, document, issues)
                Ags4Validator.ValidateParentKeys(group, definition, document, schema, issues)
            End If
        Next

        If document.FindGroup("DICT") Is Nothing AndAlso issues.Any(Function(item) item.RuleRef = "Rule 9") Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 18", "DICT", 0, "GROUP", "A DICT group is required to define all non-standard groups and headings.", "")
        End If

        ' PROJ and TRAN must each be present with exactly one data row.
        Ags4Validator.ValidateSingleDataRow(document.FindGroup("PROJ"), "PROJ", "Rule 13", issues)
        Ags4Validator.ValidateSingleDataRow(document.FindGroup("TRAN"), "TRAN", "Rule 14", issues)
    End Sub

    ''' <summary>
    ''' Applies the naming rules for a known group: the group name pattern, each heading's
    ''' dictionary entry, its spelling and shape, the group it borrows from, and finally heading
    ''' order against the dictionary.
    ''' </summary>
    Private Shared Sub ValidateNames(ByVal group As Ags4Group, ByVal definition As Ags4GroupDefinition, ByVal schema As Ags4Schema, ByVal formatName As String, ByVal issues As List(Of Ags4Issue))
        ' The regex is case-sensitive, so a lower-case group name fails even though group lookups
        ' elsewhere ignore case.
        If Not Regex.IsMatch(group.Name, "^[A-Z]{4}$") Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 19", group.Name, group.GroupRow.LineNumber, "GROUP", "A group name must contain exactly four uppercase letters.", group.Name)
        End If

        Dim headingNames As List(Of String) = New List(Of String)()
        ' Index 0 is the HEADING descriptor. Blank headings are skipped, and every check below
        ' uses the trimmed name.
        For index As Integer = 1 To group.HeadingRow.Fields.Count - 1
            Dim heading As String = group.HeadingRow.Fields(index).Trim()
            If heading = "" Then Continue For
            headingNames.Add(heading)
            If definition.FindHeading(heading) Is Nothing Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 9", group.Name, group.HeadingRow.LineNumber, heading, "Heading '" & heading & "' is not defined for group '" & group.Name & "'.", heading)
            End If
            ' Only upper-case letters, digits and underscores are allowed, up to nine characters;
            ' for example 'LOCA_TYPE_X' has 11 characters and fails the length test.
            If heading.Length > 9 OrElse Not Regex.IsMatch(heading, "^[A-Z0-9_]+$") Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 19a", group.Name, group.HeadingRow.LineNumber, heading, "A heading must use uppercase letters, digits and underscores and be no more than nine characters.", heading)
            End If
            ' Applies a stricter shape: four characters, one underscore, then one to four
            ' characters. 'LOCA_ID' passes, while 'LOCA_TYPEX' and 'LOC_ID' fail; one heading can
            ' fail both 19a and 19b.
            If Not Regex.IsMatch(heading, "^[A-Z0-9]{4}_[A-Z0-9]{1,4}$") Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 19b", group.Name, group.HeadingRow.LineNumber, heading, "A heading must contain a four-character group identifier, an underscore and a field name of up to four characters.", heading)
            End If

            ' The text before the first underscore names the group the heading belongs to; with no
            ' underscore the whole heading is the prefix. Headings prefixed with the current
            ' group, SPEC or TEST need no further lookup.
            Dim prefix As String = heading.Split("_"c)(0)
            If Not prefix.Equals(group.Name, StringComparison.OrdinalIgnoreCase) AndAlso Not prefix.Equals("SPEC", StringComparison.OrdinalIgnoreCase) AndAlso Not prefix.Equals("TEST", StringComparison.OrdinalIgnoreCase) Then
                Dim referenced As Ags4GroupDefinition = Nothing
                ' A foreign prefix must be a schema group that itself defines this exact heading;
                ' for example LOCA_ID used in another group must exist under LOCA.
                If Not schema.Groups.TryGetValue(prefix, referenced) Then
                    Ags4Validator.AddIssue(issues, "ERROR", "Rule 19b", group.Name, group.HeadingRow.LineNumber, heading, "The referenced group '" & prefix & "' is not defined.", heading)
                ElseIf referenced.FindHeading(heading) Is Nothing Then
                    Ags4Validator.AddIssue(issues, "ERROR", "Rule 19b", group.Name, group.HeadingRow.LineNumber, heading, "The inherited heading is not defined under group '" & prefix & "'.", heading)
                End If
            End If
        Next

        ' Order is judged only when every heading is known, so an unknown heading does not also
        ' cause an order issue. The expected list keeps the dictionary order of the headings
        ' present: file order B, A against dictionary A, B, C gives expected A, B and a Rule 7
        ' issue. A repeated heading also makes the lengths differ, so it is reported here as well.
        If headingNames.All(Function(name) definition.FindHeading(name) IsNot Nothing) Then
            Dim expected As List(Of String) = definition.Headings.Select(Function(item) item.Name).Where(Function(name) headingNames.Contains(name, StringComparer.OrdinalIgnoreCase)).ToList()
            If Not headingNames.SequenceEqual(expected, StringComparer.OrdinalIgnoreCase) Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 7", group.Name, group.HeadingRow.LineNumber, "HEADING", "Headings are not in the order defined by the " & formatName & " dictionary.", String.Join("|", headingNames))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks that each known heading's UNIT and TYPE entries name units and types the schema
    ''' holds. Blank entries are allowed, and unknown headings are skipped because Rule 9 already
    ''' covers them.
    ''' </summary>
    Private Shared Sub ValidateDeclaredRows(ByVal group As Ags4Group, ByVal definition As Ags4GroupDefinition, ByVal schema As Ags4Schema, ByVal issues As List(Of Ags4Issue))
        If group.UnitRow Is Nothing OrElse group.TypeRow Is Nothing OrElse group.HeadingRow Is Nothing Then Return
        For index As Integer = 1 To group.HeadingRow.Fields.Count - 1
            Dim heading As String = group.HeadingRow.Fields(index)
            If definition.FindHeading(heading) Is Nothing Then Continue For
            Dim unit As String = Ags4Schema.ValueAt(group.UnitRow, index)
            ' Types are upper-cased before lookup; units are passed to the lookup as written.
            Dim dataType As String = Ags4Schema.ValueAt(group.TypeRow, index).ToUpperInvariant()
            If unit <> "" AndAlso Not schema.Units.Contains(unit) Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 15", group.Name, group.UnitRow.LineNumber, heading, "Unit '" & unit & "' is not defined in the UNIT group.", unit)
            End If
            If dataType <> "" AndAlso Not schema.Types.Contains(dataType) Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 17", group.Name, group.TypeRow.LineNumber, heading, "Data type '" & dataType & "' is not defined in the TYPE group.", dataType)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes two passes over the dictionary headings. The first reports required headings missing
    ''' from the HEADING row and collects the positions of key headings that are present. The second
    ''' checks each data row for blank required fields and for repeated key combinations.
    ''' </summary>
    Private Shared Sub ValidateRequiredAndKeys(ByVal group As Ags4Group, ByVal definition As Ags4GroupDefinition, ByVal issues As List(Of Ags4Issue))
        If group.HeadingRow Is Nothing Then Return

        Dim keyIndexes As List(Of Integer) = New List(Of Integer)()
        For Each heading As Ags4HeadingDefinition In definition.Headings
            Dim index As Integer = group.HeadingIndex(heading.Name)
            If heading.IsRequired AndAlso index < 0 Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 10b", group.Name, group.HeadingRow.LineNumber, heading.Name, "Required heading '" & heading.Name & "' is missing.", "")
            End If
            ' Key positions follow dictionary order, not file order. Key headings missing from the
            ' file are left out, so the key is built only from those present.
            If heading.IsKey AndAlso index >= 0 Then keyIndexes.Add(index)
        Next

        ' The set is ordinal, so keys differing only in case are distinct.
        Dim keys As HashSet(Of String) = New HashSet(Of String)(StringComparer.Ordinal)
        For Each row As Ags4Row In group.DataRows
            For Each heading As Ags4HeadingDefinition In definition.Headings.Where(Function(item) item.IsRequired)
                Dim index As Integer = group.HeadingIndex(heading.Name)
                ' Required headings missing from the file were reported above and are skipped for
                ' each row.
                If index >= 0 AndAlso Ags4Schema.ValueAt(row, index) = "" Then
                    Ags4Validator.AddIssue(issues, "ERROR", "Rule 10b", group.Name, row.LineNumber, heading.Name, "A required field must contain a value.", "")
                End If
            Next
            If keyIndexes.Count > 0 Then
                ' ChrW(31) joins the key values so that values ('AB', 'C') and ('A', 'BC') give
                ' different keys. The issue shows the values joined with ', '.
                Dim key As String = String.Join(ChrW(31), keyIndexes.Select(Function(index) Ags4Schema.ValueAt(row, index)))
                ' Add returns False for a key already seen, so the second and later rows with the
                ' same key are reported, not the first.
                If Not keys.Add(key) Then
                    Ags4Validator.AddIssue(issues, "ERROR", "Rule 10a", group.Name, row.LineNumber, "KEY", "The combined key values must be unique within the group.", key.Replace(ChrW(31), ", "))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks every data value against the TYPE entry of its column, and for ID columns owned by
    ''' the group, that each value is unique. Unlike the other schema checks, this covers every
    ''' column, known or not.
    ''' </summary>
    Private Shared Sub ValidateDataTypes(ByVal group As Ags4Group, ByVal definition As Ags4GroupDefinition, ByVal schema As Ags4Schema, ByVal document As Ags4Document, ByVal issues As List(Of Ags4Issue))
        If group.TypeRow Is Nothing OrElse group.HeadingRow Is Nothing Then Return
        For index As Integer = 1 To group.HeadingRow.Fields.Count - 1
            Dim heading As String = group.HeadingRow.Fields(index)
            Dim dataType As String = Ags4Schema.ValueAt(group.TypeRow, index).ToUpperInvariant()
            ' A new map for each column, from ID value to the line of its first occurrence; the
            ' line is quoted in the duplicate message.
            Dim uniqueIds As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.Ordinal)

            For Each row As Ags4Row In group.DataRows
                Dim value As String = Ags4Schema.ValueAt(row, index)
                ' Blank values are never type-checked; blank required fields are handled by Rule
                ' 10b.
                If value = "" Then Continue For
                Dim unit As String = Ags4Schema.ValueAt(group.UnitRow, index)
                If Not Ags4Validator.ValueMatchesType(value, dataType, unit) Then
                    Ags4Validator.AddIssue(issues, "ERROR", "Rule 8", group.Name, row.LineNumber, heading, "Value '" & value & "' does not match declared data type '" & dataType & "'.", value)
                End If

                ' Uniqueness is checked only for ID headings whose name starts with the group
                ' name, so a borrowed ID column such as LOCA_ID in another group is not checked.
                If dataType = "ID" AndAlso heading.StartsWith(group.Name, StringComparison.OrdinalIgnoreCase) Then
                    Dim firstLine As Integer
                    If uniqueIds.TryGetValue(value, firstLine) Then
                        Ags4Validator.AddIssue(issues, "ERROR", "Rule 8", group.Name, row.LineNumber, heading, "An ID value must be unique within its group; first found at line " & firstLine.ToString(CultureInfo.InvariantCulture) & ".", value)
                    Else
                        uniqueIds.Add(value, row.LineNumber)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns whether one non-blank value fits a data type code, using the column's unit for date
    ''' and time formats. X, ID, PA, PU, RL, XN, MC and a blank type are accepted here; the lookup
    ''' and related-list passes check PA, PU and RL content. Any type code not handled below is also
    ''' accepted.
    ''' </summary>
    Private Shared Function ValueMatchesType(ByVal value As String, ByVal dataType As String, ByVal unit As String) As Boolean
        If dataType = "" OrElse dataType = "X" OrElse dataType = "ID" OrElse dataType = "PA" OrElse dataType = "PU" OrElse dataType = "RL" Then Return True
        If dataType = "XN" OrElse dataType = "MC" Then Return True
        ' YN accepts only 'Y' or 'N', in either case.
        If dataType = "YN" Then Return value.Equals("Y", StringComparison.OrdinalIgnoreCase) OrElse value.Equals("N", StringComparison.OrdinalIgnoreCase)
        If dataType = "DT" Then
            Dim parsed As DateTime
            ' Everything from the first 'Z' onward is cut off before parsing, so a trailing UTC
            ' marker does not stop the parse. The full value must also match the unit's digit
            ' pattern.
            Return DateTime.TryParse(value.Split("Z"c)(0), CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) AndAlso Ags4Validator.MatchesDateTimeUnit(value, unit)
        End If
        If dataType = "T" Then
            ' The unit is compared exactly. 'hh:mm' allows any number of hours with minutes 00 to
            ' 59, and 'mm:ss' needs two-digit minutes and seconds. Any other unit, including
            ' blank, needs hours:mm:ss, for example '12:05:30'.
            Select Case unit
                Case "hh:mm"
                    Return Regex.IsMatch(value, "^\d+:[0-5]\d$")
                Case "mm:ss"
                    Return Regex.IsMatch(value, "^[0-5]\d:[0-5]\d$")
                Case Else
                    Return Regex.IsMatch(value, "^\d+:[0-5]\d:[0-5]\d$")
            End Select
        End If
        If dataType = "U" Then
            Dim parsed As Double
            ' U accepts any invariant-culture floating-point text, such as '1.5', '-2' or '3e4'.
            Return Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, parsed)
        End If
        ' Degrees may be signed and have any number of digits; minutes and seconds run 00 to 59,
        ' with optional decimal seconds, for example '-51:30:15.5'.
        If dataType = "DMS" Then Return Regex.IsMatch(value, "^-?\d+:[0-5]\d:[0-5]\d(?:\.\d+)?$")
        ' Splits codes such as '2DP', '3SCI' or '3SF' into a count and a kind. The match ignores
        ' case, though callers have already upper-cased the type.
        Dim parsedType As Match = Regex.Match(dataType, "^(\d+)(DP|SCI|SF)$", RegexOptions.IgnoreCase)
        If parsedType.Success Then
            Dim places As Integer = Integer.Parse(parsedType.Groups(1).Value, CultureInfo.InvariantCulture)
            If parsedType.Groups(2).Value.Equals("DP", StringComparison.OrdinalIgnoreCase) Then
                ' 0DP allows an integer with an optional trailing point, such as '12' or '12.'.
                ' nDP needs a point and exactly n decimals, so for 2DP '1.50' passes and '1.5'
                ' fails.
                If places = 0 Then Return Regex.IsMatch(value, "^-?\d+\.?$")
                Return Regex.IsMatch(value, "^-?\d+\.\d{" & places.ToString(CultureInfo.InvariantCulture) & "}$")
            End If
            If parsedType.Groups(2).Value.Equals("SCI", StringComparison.OrdinalIgnoreCase) Then
                ' nSCI needs one leading digit, a point, exactly n decimals and an exponent, for
                ' example '1.23E+4' for 2SCI.
                Return Regex.IsMatch(value, "^-?\d\.\d{" & places.ToString(CultureInfo.InvariantCulture) & "}[eE][+-]?\d+$")
            End If

            Dim numericValue As Decimal
            If Not Decimal.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, numericValue) Then Return False
            ' Zero is accepted for any SF count, because all its digits are leading zeros and
            ' would count as 0 figures: '0.00' becomes '000' and then ''.
            If numericValue = 0D Then Return True
            Return Ags4Validator.CountSignificantFigures(value) = places
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a regex from the unit: each lower-case y, m, d, h or s stands for one digit, '+'
    ''' stands for either sign, and anything else is literal. For example 'yyyy-mm-dd' becomes
    ''' '^\d\d\d\d-\d\d-\d\d$'. Upper-case letters stay literal, and a blank unit accepts any value
    ''' that parsed.
    ''' </summary>
    Private Shared Function MatchesDateTimeUnit(ByVal value As String, ByVal unit As String) As Boolean
        If unit = "" Then Return True
        Dim pattern As StringBuilder = New StringBuilder("^")
        For Each character As Char In unit
            If "ymdhs".IndexOf(character) >= 0 Then
                pattern.Append("\d")
            ElseIf character = "+"c Then
                pattern.Append("[+-]")
            Else
                pattern.Append(Regex.Escape(character.ToString()))
            End If
        Next
        pattern.Append("$")
        Return Regex.IsMatch(value, pattern.ToString())
    End Function

    ''' <summary>
    ''' Counts significant figures by dropping the sign, any exponent and the point, then leading
    ''' zeros. '-0.00450' becomes '000450', then '450', giving 3; '1.20E3' becomes '120', giving 3.
    ''' Trailing zeros count.
    ''' </summary>
    Private Shared Function CountSignificantFigures(ByVal value As String) As Integer
        Return value.TrimStart("-"c, "+"c).Split("e"c, "E"c)(0).Replace(".", "").TrimStart("0"c).Length
    End Function

    ''' <summary>
    ''' Applies Rule 10c: a group whose dictionary names a parent needs that parent present with
    ''' headings, and each data row's values for the parent's key headings must match some parent
    ''' row.
    ''' </summary>
    Private Shared Sub ValidateParentKeys(ByVal group As Ags4Group, ByVal definition As Ags4GroupDefinition, ByVal document As Ags4Document, ByVal schema As Ags4Schema, ByVal issues As List(Of Ags4Issue))
        ' A blank parent or '-' means the group has no parent.
        If definition.ParentGroup = "" OrElse definition.ParentGroup = "-" Then Return
        Dim parent As Ags4Group = document.FindGroup(definition.ParentGroup)
        If parent Is Nothing OrElse parent.HeadingRow Is Nothing Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 10c", group.Name, group.GroupRow.LineNumber, "GROUP", "Parent group '" & definition.ParentGroup & "' is required when group '" & group.Name & "' is present.", definition.ParentGroup)
            Return
        End If

        Dim parentDefinition As Ags4GroupDefinition = Nothing
        ' If the parent is not in the schema, its keys are unknown and the check ends without an
        ' issue.
        If Not schema.Groups.TryGetValue(parent.Name, parentDefinition) Then Return
        ' Only parent key headings present in both groups are compared, in the parent's dictionary
        ' order; if none are shared, nothing is checked.
        Dim keyHeadings As List(Of Ags4HeadingDefinition) = parentDefinition.Headings.Where(Function(item) item.IsKey AndAlso group.HeadingIndex(item.Name) >= 0 AndAlso parent.HeadingIndex(item.Name) >= 0).ToList()
        If keyHeadings.Count = 0 Then Return

        ' Parent keys are joined with ChrW(31) and compared ordinally, so values must match
        ' exactly, case included.
        Dim parentKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.Ordinal)
        For Each row As Ags4Row In parent.DataRows
            parentKeys.Add(String.Join(ChrW(31), keyHeadings.Select(Function(item) Ags4Schema.ValueAt(row, parent.HeadingIndex(item.Name)))))
        Next
        For Each row As Ags4Row In group.DataRows
            Dim key As String = String.Join(ChrW(31), keyHeadings.Select(Function(item) Ags4Schema.ValueAt(row, group.HeadingIndex(item.Name))))
            ' A row whose shared key values are all blank is skipped: two blank keys join to
            ' ChrW(31) alone, which becomes '' once it is removed. The issue names only the first
            ' key heading.
            If key.Replace(ChrW(31), "") <> "" AndAlso Not parentKeys.Contains(key) Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 10c", group.Name, row.LineNumber, keyHeadings(0).Name, "The parent key values do not match a row in group '" & parent.Name & "'.", key.Replace(ChrW(31), ", "))
            End If
        Next
    End Sub

    Private Shared Sub ValidateSingleDataRow(ByVal group As Ags4Group, ByVal groupName As String, ByVal rule As String, ByVal issues As List(Of Ags4Issue))
        If group Is Nothing Then
            Ags4Validator.AddIssue(issues, "ERROR", rule, groupName, 0, "GROUP", "The file must contain a " & groupName & " group.", "")
        ElseIf group.DataRows.Count <> 1 Then
            Ags4Validator.AddIssue(issues, "ERROR", rule, group.Name, group.GroupRow.LineNumber, "DATA", "Group '" & group.Name & "' must contain exactly one DATA row.", group.DataRows.Count.ToString(CultureInfo.InvariantCulture))
        End If
    End Sub

    ''' <summary>
    ''' Checks each DICT data row. DICT_TYPE must be GROUP or HEADING. A GROUP record needs a blank
    ''' DICT_HDNG and a DICT_PGRP that is '-' or a schema group. A HEADING record needs a DICT_HDNG.
    ''' User-defined names must be defined before their group appears.
    ''' </summary>
    Private Shared Sub ValidateDictionary(ByVal document As Ags4Document, ByVal schema As Ags4Schema, ByVal issues As List(Of Ags4Issue))
        Dim dict As Ags4Group = document.FindGroup("DICT")
        If dict Is Nothing OrElse dict.HeadingRow Is Nothing Then Return
        ' Column positions are looked up once; every value read below is upper-cased before
        ' comparison.
        Dim typeIndex As Integer = dict.HeadingIndex("DICT_TYPE")
        Dim groupIndex As Integer = dict.HeadingIndex("DICT_GRP")
        Dim headingIndex As Integer = dict.HeadingIndex("DICT_HDNG")
        Dim parentIndex As Integer = dict.HeadingIndex("DICT_PGRP")
        For Each row As Ags4Row In dict.DataRows
            Dim recordType As String = Ags4Schema.ValueAt(row, typeIndex).ToUpperInvariant()
            Dim definitionGroup As String = Ags4Schema.ValueAt(row, groupIndex).ToUpperInvariant()
            Dim definitionHeading As String = Ags4Schema.ValueAt(row, headingIndex).ToUpperInvariant()
            Dim parent As String = Ags4Schema.ValueAt(row, parentIndex).ToUpperInvariant()

            If recordType <> "GROUP" AndAlso recordType <> "HEADING" Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 18", "DICT", row.LineNumber, "DICT_TYPE", "DICT_TYPE must be GROUP or HEADING.", recordType)
            ElseIf recordType = "GROUP" Then
                If definitionHeading <> "" Then Ags4Validator.AddIssue(issues, "ERROR", "Rule 18", "DICT", row.LineNumber, "DICT_HDNG", "DICT_HDNG must be blank for a GROUP definition.", definitionHeading)
                If parent = "" Then
                    Ags4Validator.AddIssue(issues, "ERROR", "Rule 18", "DICT", row.LineNumber, "DICT_PGRP", "DICT_PGRP is required for a GROUP definition; use '-' when there is no parent group.", "")
                ElseIf parent <> "-" AndAlso Not schema.Groups.ContainsKey(parent) Then
                    Ags4Validator.AddIssue(issues, "ERROR", "Rule 18", "DICT", row.LineNumber, "DICT_PGRP", "The DICT parent group is not defined.", parent)
                End If
            ElseIf definitionHeading = "" Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 18", "DICT", row.LineNumber, "DICT_HDNG", "DICT_HDNG is required for a HEADING definition.", "")
            End If

            ' A leading '?' on the group or heading marks a user-defined definition; only such
            ' rows get the define-before-use check.
            Dim userDefinedDefinition As Boolean = definitionGroup.StartsWith("?", StringComparison.Ordinal) OrElse definitionHeading.StartsWith("?", StringComparison.Ordinal)
            Dim customGroup As Ags4Group = document.FindGroup(definitionGroup)
            ' Compares file lines: a DICT row below the GROUP row of the group it defines comes
            ' too late. If that group is not in the file, nothing is reported.
            If userDefinedDefinition AndAlso customGroup IsNot Nothing AndAlso row.LineNumber > customGroup.GroupRow.LineNumber Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 18a", "DICT", row.LineNumber, If(recordType = "GROUP", "DICT_GRP", "DICT_HDNG"), "A user-defined group or heading must be defined before it is used.", If(recordType = "GROUP", definitionGroup, definitionHeading))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the cross-reference passes against the file's own UNIT, TYPE, ABBR, TRAN and FILE
    ''' content; each reads the document and appends issues on its own.
    ''' </summary>
    Private Shared Sub ValidateReferences(ByVal document As Ags4Document, ByVal schema As Ags4Schema, ByVal sourcePath As String, ByVal issues As List(Of Ags4Issue))
        Ags4Validator.ValidateLookupDefinitions(document, issues)
        Ags4Validator.ValidateRelatedLists(document, schema, issues)
        Ags4Validator.ValidateFiles(document, sourcePath, issues)
    End Sub

    ''' <summary>
    ''' Compares the units and types used anywhere in the file with the file's own UNIT and TYPE
    ''' groups, not the dictionary. Each missing unit is reported once, at the first place it was
    ''' recorded. Types that are defined but never used get an INFO issue.
    ''' </summary>
    Private Shared Sub ValidateLookupDefinitions(ByVal document As Ags4Document, ByVal issues As List(Of Ags4Issue))
        Dim unitGroup As Ags4Group = document.FindGroup("UNIT")
        ' Unit names match case-sensitively and type names ignore case. A missing group gives an
        ' empty set, so every unit or type used is then reported as well.
        Dim definedUnits As HashSet(Of String) = Ags4Validator.CollectGroupValues(unitGroup, "UNIT_UNIT", StringComparer.Ordinal)
        ' Keyed by unit text, so a unit missing in many places gives one issue; the first
        ' occurrence met in group order is kept.
        Dim missingUnits As Dictionary(Of String, Ags4Validator.LookupOccurrence) = New Dictionary(Of String, Ags4Validator.LookupOccurrence)(StringComparer.Ordinal)
        If unitGroup Is Nothing Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 15", "UNIT", 0, "GROUP", "The file must contain a UNIT group defining all units used.", "")
        End If

        Dim typeGroup As Ags4Group = document.FindGroup("TYPE")
        Dim definedTypes As HashSet(Of String) = Ags4Validator.CollectGroupValues(typeGroup, "TYPE_TYPE", StringComparer.OrdinalIgnoreCase)
        Dim usedTypes As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If typeGroup Is Nothing Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 17", "TYPE", 0, "GROUP", "The file must contain a TYPE group defining all data types used.", "")
        End If

        For Each group As Ags4Group In document.Groups
            If group.HeadingRow Is Nothing Then Continue For

            If group.UnitRow IsNot Nothing Then
                ' Index 0 holds the UNIT descriptor; the heading named in the issue comes from the
                ' same index in the HEADING row.
                For index As Integer = 1 To group.UnitRow.Fields.Count - 1
                    Dim unit As String = Ags4Schema.ValueAt(group.UnitRow, index)
                    If unit <> "" AndAlso Not definedUnits.Contains(unit) Then
                        Ags4Validator.RecordLookupOccurrence(missingUnits, unit, group.Name, group.UnitRow.LineNumber, Ags4Schema.ValueAt(group.HeadingRow, index))
                    End If
                Next
            End If

            If group.TypeRow IsNot Nothing Then
                For index As Integer = 1 To group.TypeRow.Fields.Count - 1
                    Dim dataType As String = Ags4Schema.ValueAt(group.TypeRow, index).ToUpperInvariant()
                    Dim heading As String = Ags4Schema.ValueAt(group.HeadingRow, index)
                    ' Every non-blank type counts as used, even an undefined one, for the
                    ' unused-type report below.
                    If dataType <> "" Then usedTypes.Add(dataType)
                    ' Unlike units, an undefined type is reported at every use.
                    If dataType <> "" AndAlso Not definedTypes.Contains(dataType) Then
                        Ags4Validator.AddIssue(issues, "ERROR", "Rule 17", group.Name, group.TypeRow.LineNumber, heading, "Data type '" & dataType & "' is not defined in the file's TYPE group.", dataType)
                    End If

                    ' PU columns hold unit names as data, so each value must also be a defined
                    ' unit and goes into the same report-once map.
                    If dataType = "PU" Then
                        For Each row As Ags4Row In group.DataRows
                            Dim value As String = Ags4Schema.ValueAt(row, index)
                            If value <> "" AndAlso Not definedUnits.Contains(value) Then
                                Ags4Validator.RecordLookupOccurrence(missingUnits, value, group.Name, row.LineNumber, heading)
                            End If
                        Next
                    End If
                Next
            End If
        Next

        ' Issues come out in order of the recorded line, which is the first use met while walking
        ' the groups.
        For Each occurrence As Ags4Validator.LookupOccurrence In missingUnits.Values.OrderBy(Function(item) item.LineNumber)
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 15", occurrence.GroupName, occurrence.LineNumber, occurrence.HeadingName, "Unit '" & occurrence.Value & "' is not defined in the file's UNIT group.", occurrence.Value)
        Next

        If typeGroup IsNot Nothing Then
            Dim typeIndex As Integer = typeGroup.HeadingIndex("TYPE_TYPE")
            ' Each TYPE row whose type appears in no group's TYPE row is noted with INFO severity;
            ' if a type is listed twice, each row is noted.
            For Each row As Ags4Row In typeGroup.DataRows
                Dim dataType As String = Ags4Schema.ValueAt(row, typeIndex).ToUpperInvariant()
                If dataType <> "" AndAlso Not usedTypes.Contains(dataType) Then
                    Ags4Validator.AddIssue(issues, "INFO", "TYPE", "TYPE", row.LineNumber, "TYPE_TYPE", "Data type '" & dataType & "' is defined in the TYPE group but is not used in any TYPE row.", dataType)
                End If
            Next
        End If

        Ags4Validator.ValidateAbbreviationDefinitions(document, issues)
    End Sub

    ''' <summary>
    ''' Builds, for each heading, the set of codes listed in ABBR, then checks every PA field value
    ''' against the set for its own heading. Each missing heading and code pair is reported once.
    ''' </summary>
    Private Shared Sub ValidateAbbreviationDefinitions(ByVal document As Ags4Document, ByVal issues As List(Of Ags4Issue))
        Dim abbr As Ags4Group = document.FindGroup("ABBR")
        Dim definitions As Dictionary(Of String, HashSet(Of String)) = New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        If abbr IsNot Nothing Then
            Dim headingIndex As Integer = abbr.HeadingIndex("ABBR_HDNG")
            Dim codeIndex As Integer = abbr.HeadingIndex("ABBR_CODE")
            For Each row As Ags4Row In abbr.DataRows
                Dim heading As String = Ags4Schema.ValueAt(row, headingIndex)
                Dim code As String = Ags4Schema.ValueAt(row, codeIndex)
                ' Rows without a heading or code define nothing and are ignored; both the heading
                ' and code lookups ignore case.
                If heading = "" OrElse code = "" Then Continue For
                Dim values As HashSet(Of String) = Nothing
                If Not definitions.TryGetValue(heading, values) Then
                    values = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    definitions.Add(heading, values)
                End If
                values.Add(code)
            Next
        End If

        ' PA fields may hold several codes joined by TRAN_RCON, or '+' when TRAN gives none; for
        ' example 'CP+RC' is checked as 'CP' and 'RC'.
        Dim separator As String = Ags4Validator.FindTransactionValue(document, "TRAN_RCON", "+")
        Dim usesAbbreviation As Boolean = False
        Dim missingValues As Dictionary(Of String, Ags4Validator.LookupOccurrence) = New Dictionary(Of String, Ags4Validator.LookupOccurrence)(StringComparer.OrdinalIgnoreCase)
        For Each group As Ags4Group In document.Groups
            If group.HeadingRow Is Nothing OrElse group.TypeRow Is Nothing Then Continue For
            For index As Integer = 1 To group.TypeRow.Fields.Count - 1
                If Not Ags4Schema.ValueAt(group.TypeRow, index).Equals("PA", StringComparison.OrdinalIgnoreCase) Then Continue For
                usesAbbreviation = True
                Dim heading As String = Ags4Schema.ValueAt(group.HeadingRow, index)
                Dim allowed As HashSet(Of String) = Nothing
                ' allowed stays Nothing when ABBR lists no codes for this heading, and every
                ' non-blank value is then recorded as missing.
                definitions.TryGetValue(heading, allowed)
                For Each row As Ags4Row In group.DataRows
                    For Each value As String In Ags4Validator.SplitRelation(Ags4Schema.ValueAt(row, index), separator)
                        If value = "" Then Continue For
                        If allowed Is Nothing OrElse Not allowed.Contains(value) Then
                            ' The key combines heading and code, so the same code under two
                            ' headings is tracked separately; the code alone is kept as the
                            ' displayed value.
                            Dim missingKey As String = heading & ChrW(31) & value
                            Ags4Validator.RecordLookupOccurrence(missingValues, missingKey, group.Name, row.LineNumber, heading, value)
                        End If
                    Next
                Next
            Next
        Next

        ' Without an ABBR group, this single Rule 16 issue replaces the per-value issues, which
        ' would otherwise list every PA value.
        If usesAbbreviation AndAlso abbr Is Nothing Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 16", "ABBR", 0, "GROUP", "An ABBR group is required because one or more fields use data type PA.", "")
            Return
        End If

        For Each occurrence As Ags4Validator.LookupOccurrence In missingValues.Values.OrderBy(Function(item) item.LineNumber)
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 16", occurrence.GroupName, occurrence.LineNumber, occurrence.HeadingName, "Abbreviation '" & occurrence.Value & "' is not defined for heading '" & occurrence.HeadingName & "' in the ABBR group.", occurrence.Value)
        Next
    End Sub

    ''' <summary>
    ''' Holds where a missing lookup value was first met, so that it can be reported once.
    ''' </summary>
    Private NotInheritable Class LookupOccurrence
        Public Property GroupName As String = ""
        Public Property LineNumber As Integer
        Public Property HeadingName As String = ""
        Public Property Value As String = ""
    End Class

    ''' <summary>
    ''' Adds an entry only when the key is new, so the first recorded occurrence wins; Value falls
    ''' back to the key when not given.
    ''' </summary>
    Private Shared Sub RecordLookupOccurrence(ByVal target As Dictionary(Of String, Ags4Validator.LookupOccurrence), ByVal key As String, ByVal groupName As String, ByVal lineNumber As Integer, ByVal headingName As String, Optional ByVal value As String = Nothing)
        If Not target.ContainsKey(key) Then
            target.Add(key, New Ags4Validator.LookupOccurrence() With {
                .GroupName = groupName,
                .LineNumber = lineNumber,
                .HeadingName = headingName,
                .Value = If(value Is Nothing, key, value)
            })
        End If
    End Sub

    ''' <summary>
    ''' Collects the non-blank values of one column across a group's data rows. A missing group or
    ''' column gives an empty set rather than Nothing, so callers can test membership directly.
    ''' </summary>
    Private Shared Function CollectGroupValues(ByVal group As Ags4Group, ByVal headingName As String, ByVal comparer As StringComparer) As HashSet(Of String)
        Dim values As HashSet(Of String) = New HashSet(Of String)(comparer)
        If group Is Nothing Then Return values
        Dim index As Integer = group.HeadingIndex(headingName)
        If index < 0 Then Return values
        For Each row As Ags4Row In group.DataRows
            Dim value As String = Ags4Schema.ValueAt(row, index)
            If value <> "" Then values.Add(value)
        Next
        Return values
    End Function

    ''' <summary>
    ''' Finds each RL column the dictionary declares for a group and checks every record link in it.
    ''' If any RL column is present, TRAN must also supply one-character TRAN_DLIM and TRAN_RCON
    ''' values.
    ''' </summary>
    Private Shared Sub ValidateRelatedLists(ByVal document As Ags4Document, ByVal schema As Ags4Schema, ByVal issues As List(Of Ags4Issue))
        ' The defaults '|' and '+' apply when TRAN lacks a value, so links are still parsed; the
        ' checks at the end then report the missing values.
        Dim delimiter As String = Ags4Validator.FindTransactionValue(document, "TRAN_DLIM", "|")
        Dim separator As String = Ags4Validator.FindTransactionValue(document, "TRAN_RCON", "+")
        Dim usesRelatedList As Boolean = False

        For Each group As Ags4Group In document.Groups
            Dim definition As Ags4GroupDefinition = Nothing
            If group.HeadingRow Is Nothing OrElse Not schema.Groups.TryGetValue(group.Name, definition) Then Continue For
            ' RL columns are taken from the dictionary definition, not from the file's TYPE row.
            For Each heading As Ags4HeadingDefinition In definition.Headings.Where(Function(item) item.DataType.Equals("RL", StringComparison.OrdinalIgnoreCase))
                Dim index As Integer = group.HeadingIndex(heading.Name)
                If index < 0 Then Continue For
                ' Set whenever an RL heading is present, even with no data, so the TRAN checks
                ' still run.
                usesRelatedList = True
                For Each row As Ags4Row In group.DataRows
                    Dim value As String = Ags4Schema.ValueAt(row, index)
                    If value = "" Then Continue For
                    ' A value can hold several links joined by the record connector, each trimmed;
                    ' for example 'LOCA|BH1+LOCA|BH2' gives two links.
                    For Each link As String In Ags4Validator.SplitRelation(value, separator)
                        Ags4Validator.ValidateRecordLink(link, delimiter, document, schema, group, row, heading, issues)
                    Next
                Next
            Next
        Next

        If usesRelatedList Then
            ' Asks again with a blank default to tell a supplied value apart from the fallback.
            If Ags4Validator.FindTransactionValue(document, "TRAN_DLIM", "") = "" Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 11a", "TRAN", 0, "TRAN_DLIM", "TRAN_DLIM must be supplied when related-list fields are used.", delimiter)
            End If
            If Ags4Validator.FindTransactionValue(document, "TRAN_RCON", "") = "" Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 11b", "TRAN", 0, "TRAN_RCON", "TRAN_RCON must be supplied when related-list fields are used.", separator)
            End If
            ' Length is checked on the resolved value; the one-character fallbacks pass, so only a
            ' supplied value of another length is reported.
            If delimiter.Length <> 1 Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 11a", "TRAN", 0, "TRAN_DLIM", "TRAN_DLIM must contain one character.", delimiter)
            End If
            If separator.Length <> 1 Then
                Ags4Validator.AddIssue(issues, "ERROR", "Rule 11b", "TRAN", 0, "TRAN_RCON", "TRAN_RCON must contain one character.", separator)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks one link made of a group name and key values separated by the delimiter. The group
    ''' must exist in both the file and the schema, the number of values must equal the group's
    ''' dictionary key headings, and exactly one data row must match them all.
    ''' </summary>
    Private Shared Sub ValidateRecordLink(ByVal link As String, ByVal delimiter As String, ByVal document As Ags4Document, ByVal schema As Ags4Schema, ByVal sourceGroup As Ags4Group, ByVal sourceRow As Ags4Row, ByVal sourceHeading As Ags4HeadingDefinition, ByVal issues As List(Of Ags4Issue))
        If link = "" OrElse delimiter = "" OrElse Not link.Contains(delimiter) Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 11c", sourceGroup.Name, sourceRow.LineNumber, sourceHeading.Name, "A record link must contain the TRAN_DLIM character.", link)
            Return
        End If
        ' With delimiter '|', 'LOCA|BH1' gives fields 'LOCA' and 'BH1': fields(0) is the group and
        ' the rest are key values in dictionary key order.
        Dim fields As String() = link.Split(New String() {delimiter}, StringSplitOptions.None)
        Dim targetGroup As Ags4Group = document.FindGroup(fields(0))
        Dim targetDefinition As Ags4GroupDefinition = Nothing
        If targetGroup Is Nothing OrElse Not schema.Groups.TryGetValue(fields(0), targetDefinition) Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 11c", sourceGroup.Name, sourceRow.LineNumber, sourceHeading.Name, "The record link refers to an unavailable group.", link)
            Return
        End If
        Dim keyHeadings As List(Of Ags4HeadingDefinition) = targetDefinition.Headings.Where(Function(item) item.IsKey).ToList()
        ' A group with one key heading needs exactly one value after the group name; more or fewer
        ' values is an issue.
        If fields.Length - 1 <> keyHeadings.Count Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 11c", sourceGroup.Name, sourceRow.LineNumber, sourceHeading.Name, "The record link does not contain the expected number of key values.", link)
            Return
        End If
        ' A row matches when each key heading is present in the target's HEADING row and its value
        ' equals the link value at the same position, compared ordinally. A key heading missing
        ' from the file makes every row fail.
        Dim matches As Integer = targetGroup.DataRows.Count(Function(row) keyHeadings.Select(Function(heading, index) targetGroup.HeadingIndex(heading.Name) >= 0 AndAlso String.Equals(Ags4Schema.ValueAt(row, targetGroup.HeadingIndex(heading.Name)), fields(index + 1), StringComparison.Ordinal)).All(Function(matched) matched))
        ' Zero matches and more than one match are both errors, each with its own message.
        If matches <> 1 Then
            Ags4Validator.AddIssue(issues, "ERROR", "Rule 11c", sourceGroup.Name, sourceRow.LineNumber, sourceHeading.Name, If(matches = 0, "No record matches the record link.", "The record link matches more than one record."), link)
        End If
    End Sub

    ''' <summary>
    ''' Checks FILE references. Each FILE row naming a set and a file must have that file in a
    ''' FILE\set folder beside the checked file. Every FILE_FSET value used in another group must be
    ''' a set listed in FILE.
    ''' </summary>
    Private Shared Sub ValidateFiles(ByVal document As Ags4Document, ByVal sourcePath As String, ByVal issues As List(Of Ags4Issue))
        Dim files As Ags4Group = document.FindGroup("FILE")
        Dim fileSets As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If files IsNot Nothing Then
            Dim fsetIndex As Integer = files.HeadingIndex("FILE_FSET")
            Dim nameIndex As Integer = files.HeadingIndex("FILE_NAME")
            For Each row As Ags4Row In files.DataRows
                Dim fset As String = Ags4Schema.ValueAt(row, fsetIndex)
                Dim fileName As String = Ags4Schema.ValueAt(row, nameIndex)
                ' A set is collected even when FILE_NAME is blank, so other groups can refer to it
                ' without a file being named.
                If fset <> "" Then fileSets.Add(fset)
                If fset <> "" AndAlso fileName <> "" Then
                    ' For a file checked in folder D, set S and name N, the expected path is
                    ' D\FILE\S\N.
                    Dim attachedPath As String = Path.Combine(Path.GetDirectoryName(sourcePath), "FILE", fset, fileName)
                    If Not File.Exists(attachedPath) Then
                        Ags4Validator.AddIssue(issues, "ERROR", "Rule 20", "FILE", row.LineNumber, "FILE_NAME", "The referenced file was not found at '" & attachedPath & "'.", fileName)
                    End If
                End If
            Next
        End If

        For Each group As Ags4Group In document.Groups
            Dim fileSetIndex As Integer = group.HeadingIndex("FILE_FSET")
            ' The FILE group is skipped because its own FILE_FSET values are the definitions.
            If fileSetIndex < 0 OrElse group.Name.Equals("FILE", StringComparison.OrdinalIgnoreCase) Then Continue For
            For Each row As Ags4Row In group.DataRows
                Dim fset As String = Ags4Schema.ValueAt(row, fileSetIndex)
                ' Set names are matched without regard to case.
                If fset <> "" AndAlso Not fileSets.Contains(fset) Then
                    Ags4Validator.AddIssue(issues, "ERROR", "Rule 20", group.Name, row.LineNumber, "FILE_FSET", "FILE_FSET does not match a definition in the FILE group.", fset)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' A blank or missing TRAN_AGS gives "".
    ''' </summary>
    Private Shared Function FindDeclaredVersion(ByVal document As Ags4Document) As String
        Return Ags4Validator.FindTransactionValue(document, "TRAN_AGS", "")
    End Function

    ''' <summary>
    ''' Gives the line for version issues: the first TRAN data row, else the TRAN GROUP row, else 0
    ''' when TRAN is absent.
    ''' </summary>
    Private Shared Function FindTransactionLineNumber(ByVal document As Ags4Document) As Integer
        Dim tran As Ags4Group = document.FindGroup("TRAN")
        If tran Is Nothing Then Return 0
        If tran.DataRows.Count > 0 Then Return tran.DataRows(0).LineNumber
        Return tran.GroupRow.LineNumber
    End Function

    ''' <summary>
    ''' Reads one TRAN heading from the first data row only. A missing TRAN group, data row or
    ''' heading, or a blank value, all return the default.
    ''' </summary>
    Private Shared Function FindTransactionValue(ByVal document As Ags4Document, ByVal heading As String, ByVal defaultValue As String) As String
        Dim tran As Ags4Group = document.FindGroup("TRAN")
        If tran Is Nothing OrElse tran.DataRows.Count = 0 Then Return defaultValue
        Dim index As Integer = tran.HeadingIndex(heading)
        If index < 0 Then Return defaultValue
        Dim value As String = Ags4Schema.ValueAt(tran.DataRows(0), index)
        Return If(value = "", defaultValue, value)
    End Function

    ''' <summary>
    ''' Splits on the whole connector string and trims each part. Empty parts are kept, so callers
    ''' skip them; a blank connector leaves the value whole and untrimmed.
    ''' </summary>
    Private Shared Function SplitRelation(ByVal value As String, ByVal connector As String) As IEnumerable(Of String)
        If connector = "" Then Return New String() {value}
        Return value.Split(New String() {connector}, StringSplitOptions.None).Select(Function(item) item.Trim())
    End Function

    Private Shared Sub AddIssue(ByVal issues As List(Of Ags4Issue), ByVal severity As String, ByVal rule As String, ByVal group As String, ByVal line As Integer, ByVal field As String, ByVal message As String, ByVal value As String)
        issues.Add(New Ags4Issue() With {
            .Severity = severity,
            .RuleRef = rule,
            .GroupName = group,
            .LineNumber = line,
            .FieldName = field,
            .Message = message,
            .CellValue = value
        })
    End Sub
End Class
