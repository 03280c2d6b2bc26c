' Checks one AGS data file and returns every problem found as a list of ValidationIssue records,
' each with a severity, rule reference, group, line, heading and offending value. Validate first
' scans the raw bytes for non-ASCII characters. It then re-reads the text and builds AgsGroup
' objects one group at a time: a **GROUP line, its heading lines, its <UNITS> lines and its data
' rows, with <CONT> rows merged into the row above. Line and row checks report during parsing, and
' each finished standard group is checked for duplicate keys. Once every group exists,
' cross-reference passes compare data against ABBR, CODE, DICT and UNIT, followed by file-level
' checks for required groups, HOLE_ID references, file names and the declared version, all
' appending to one shared issue list.
Imports System.Text
Imports System.Text.RegularExpressions
Imports AgsChecker.Ags4

''' <summary>
''' All methods and fields of the class are Shared. The regexes and lookup sets are built once and
''' only read afterwards, so calls to Validate share no changing state.
''' </summary>
Public Class AgsValidator

    ' Some AGS groups legitimately have no HOLE_ID heading, so the
    ' missing-first-heading check should not warn about them.
    Private Shared ReadOnly GroupsWithoutHoleId As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From
    {"ABBR", "DICT", "CODE", "UNIT", "FILE", "PROJ"}

    ''' <summary>
    ''' Accepts an optional sign, then either digits with an optional fraction or a bare fraction,
    ''' then an optional exponent. "12", "-3.", ".5" and "1.5E-3" match; "1,5" and "" do not.
    ''' </summary>
    Private Shared ReadOnly NumericRegex As New Regex("^[\+\-]?((\d+(\.\d*)?)|(\.\d+))([eE][\+\-]?\d+)?$", RegexOptions.Compiled)
    ''' <summary>
    ''' A heading must be '*' followed by at least one upper-case letter, digit, underscore or '?'.
    ''' The class has no lower-case letters, so "*hole_id" fails here even though other lookups
    ''' compare headings ignoring case.
    ''' </summary>
    Private Shared ReadOnly HeadingNameOK As New Regex("^\*[\?A-Z0-9_]+$", RegexOptions.Compiled)
    ''' <summary>
    ''' Applied only to tokens that start with "*?": after those two characters come one to nine of
    ''' [A-Z0-9_], so "*?XYZ_DEPTH" (nine characters) passes and "*?XYZ_DEPTHS" (ten) fails.
    ''' </summary>
    Private Shared ReadOnly NonStdHeadingOK As New Regex("^\*\?[A-Z0-9_]{1,9}$", RegexOptions.Compiled)
    ''' <summary>
    ''' "**?" followed by one to four upper-case letters, e.g. "**?ICCT"; digits, underscores and
    ''' lower case are rejected.
    ''' </summary>
    Private Shared ReadOnly NonStdGroupOK As New Regex("^\*\*\?[A-Z]{1,4}$", RegexOptions.Compiled)
    ''' <summary>
    ''' "**" followed by one to four upper-case letters: "**HOLE" passes, while "**HOLE1" and
    ''' "**hole" fail.
    ''' </summary>
    Private Shared ReadOnly StdGroupOK As New Regex("^\*\*[A-Z]{1,4}$", RegexOptions.Compiled)

    ''' <summary>
    ''' Used by the HOLE_ID reference check. It returns the column of "*HOLE_ID" if there is one,
    ''' otherwise the column of "*?HOLE_ID", otherwise -1, so the standard spelling wins when both
    ''' are present.
    ''' </summary>
    Private Shared Function FindHoleIdHeadingIndex(grp As AgsGroup) As Integer
        Dim idx = grp.Headings.FindIndex(Function(heading) heading.Equals("*HOLE_ID", StringComparison.OrdinalIgnoreCase))
        If idx >= 0 Then Return idx
        Return grp.Headings.FindIndex(Function(heading) heading.Equals("*?HOLE_ID", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Reads the file twice, first as bytes and then as ASCII lines, and returns the issues in the
    ''' order they were raised. Parsing is a single forward pass over nonBlank driven by idx, which
    ''' every inner loop advances. Each inner loop stops at the first line of the next section, so
    ''' the outer loop resumes exactly there. Cross-group checks run only after the pass, because
    ''' they need every group's headings and rows. Exceptions from the file reads are not caught
    ''' here.
    ''' </summary>
    Public Shared Function Validate(path As String) As List(Of ValidationIssue)
        Dim Issues As New List(Of ValidationIssue)

        Dim bytes As Byte() = System.IO.File.ReadAllBytes(path)
        Dim lineNumbersWithNonAscii As New HashSet(Of Integer)()
        ' Every byte of 128 or more is outside ASCII. A character stored in several bytes yields
        ' several such bytes, but the per-line set below lets only the first one on a line raise
        ' an issue.
        For offset As Integer = 0 To bytes.Length - 1
            If bytes(offset) >= 128 Then
                ' Line and column are recomputed from the start of the file for each such byte.
                ' GetLineColumnFromByteOffset explains how CR and LF are counted.
                Dim pos = GetLineColumnFromByteOffset(bytes, offset)
                Dim lineNum = pos.Item1
                Dim colNum = pos.Item2
                ' The set holds the line numbers already reported, so a line with three accented
                ' letters yields a single Rule 1 issue, placed at the first of them.
                If Not lineNumbersWithNonAscii.Contains(lineNum) Then
                    lineNumbersWithNonAscii.Add(lineNum)
                    Dim actualChar As String = GetNonAsciiCharacter(bytes, offset)
                    Dim message = "Unsupported non-ASCII character '" & actualChar & "' found at line " & lineNum.ToString() & ", column " & colNum.ToString() & ". Replace it with plain text, e.g. use 'deg' instead of '°'. Only the first non-ASCII character on this line is reported."
                    ' The value carries the raw byte in hex and its zero-based offset in the file.
                    ' Because actualChar is built from this one byte alone, these two numbers are
                    ' the exact location data.
                    Dim value = "Character: " & actualChar & ", byte: 0x" & bytes(offset).ToString("X2") & ", byte position: " & offset.ToString()
                    ' The group name is left blank because group start lines are not known yet.
                    ' AttachGroupFieldToRule1Issues fills it in after all groups have been parsed.
                    Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 1", "", lineNum, "", message, value, path))
                End If
            End If
        Next

        ' Read as ASCII so any remaining non-ASCII bytes arrive as "?"
        ' (those cases are also reported by the byte-level check above).
        Dim rawLines = System.IO.File.ReadAllLines(path, System.Text.Encoding.ASCII)
        ' Non-blank lines paired with their original (1-based) file line numbers.
        ' We collapse runs of <CONT> lines (AGS continuation rows) into the
        ' preceding data row below so the count check doesn't false-positive on
        ' rows that are wrapped across multiple <CONT> lines.
        Dim nonBlank As New List(Of String)
        ' origLine(i) is the 1-based file line of nonBlank(i). Issues raised during parsing report
        ' origLine(idx), a group's StartLine or a saved pending line number, never idx itself, so
        ' skipped blank lines do not shift reported line numbers.
        Dim origLine As New List(Of Integer)
        For i As Integer = 0 To rawLines.Length - 1
            Dim line = rawLines(i)
            ' Whitespace-only lines are dropped entirely, so a blank line between sections never
            ' ends a heading, units or data block early.
            If Not String.IsNullOrWhiteSpace(line) Then
                nonBlank.Add(line)
                origLine.Add(i + 1)
            End If
        Next

        ' idx is the one cursor into nonBlank, shared by the group loop and all of its inner
        ' loops.
        Dim idx As Integer = 0
        Dim groups As New List(Of AgsGroup)
        Dim groupNames As New HashSet(Of String)(StringComparer.Ordinal)
        ' Set when any **? group is seen. It is read after parsing to decide whether a **DICT
        ' group is required.
        Dim hasNonStandard As Boolean = False

        ' Track duplicate groups which may differ in heading layout.
        Dim groupLayouts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' Each pass of this loop consumes one group: the **GROUP line, then its heading lines,
        ' then its <UNITS> lines, then its data rows up to the next group line.
        While idx < nonBlank.Count
            Dim raw = nonBlank(idx).Trim()
            ' A line reached here outside any group, such as stray text before the first group, is
            ' warned about and skipped one line at a time. This test uses the trimmed line, while
            ' the inner loops below test the untrimmed text.
            If Not raw.StartsWith("""**") Then
                Issues.Add(IssueFactory.MakeIssue("WARNING", "Rule 10", "", origLine(idx), "", "Line not within a group (missing ""**GROUP"")", raw, path))
                idx += 1
                Continue While
            End If

            ' Unquote strips the surrounding quotes, so the name keeps its asterisks, e.g.
            ' "**?XYZ". StartLine is the real file line of the group line.
            Dim grp As New AgsGroup With {.Name = Unquote(raw), .StartLine = origLine(idx)}
            ' NonStandard marks a user-defined group. Later passes check such groups against
            ' **DICT instead of the built-in key map.
            grp.NonStandard = grp.Name.StartsWith("**?")
            If grp.NonStandard Then
                hasNonStandard = True
                If Not NonStdGroupOK.IsMatch(grp.Name) Then
                    Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 22", grp.Name, grp.StartLine, "", "Non-standard group must match **? + 1–4 uppercase letters.", grp.Name, path))
                End If
                ' BaseName drops the "**?" or "**" prefix, so "**?XYZ" gives "XYZ", and every
                ' later lookup by group type uses BaseName. The prefix is cut even when the name
                ' failed its pattern check.
                grp.BaseName = grp.Name.Substring(3)
            Else
                If Not StdGroupOK.IsMatch(grp.Name) Then
                    Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 10/22", grp.Name, grp.StartLine, "", "Standard group name must match ** + 1–4 uppercase letters.", grp.Name, path))
                End If
                grp.BaseName = grp.Name.Substring(2)
            End If
            ' Steps past the group line so that the heading loop starts on the next non-blank
            ' line.
            idx += 1


            ' After the group line, handle one or more HEADINGS lines
            ' Read HEADINGS (with continuation)
            Dim pendingHeadingsLine As String = Nothing
            ' pendingHeadingsLine holds the previous heading line of this group, so the next line
            ' can be treated as its continuation. Nothing means the current line is the first
            ' heading line.
            Dim pendingHeadingsLineNo As Integer = -1

            ' A heading line starts with a quote and a single '*' but not "**". The loop therefore
            ' ends at <UNITS>, at a data row or at the next group, and the match is made on the
            ' untrimmed line.
            While idx < nonBlank.Count AndAlso nonBlank(idx).StartsWith("""*") AndAlso Not nonBlank(idx).StartsWith("""**")
                Dim line = nonBlank(idx)
                ' Heading lines may end with a comma because that is how a line signals a
                ' continuation. The comma rules themselves are enforced further down.
                If Not IsQuotedCsvLine(line, allowTrailingComma:=True) Then
                    Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 8", grp.Name, origLine(idx), "", "HEADINGS line is not fully quoted CSV.", "", path))
                End If
                If LooksLikeWrongDelimiter(line) Then
                    Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 9", grp.Name, origLine(idx), "", "HEADINGS line appears to use ';' instead of commas.", "", path))
                End If
                ' The 240 limit counts every character of the physical line, quotes and commas
                ' included.
                If line.Length > 240 Then
                    Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 12", grp.Name, origLine(idx), "", "HEADINGS line exceeds 240 characters; use continuation.", "", path))
                End If
                ' Every heading line after the first in the block is a continuation of the line
                ' before it.
                Dim haveContinuation = (pendingHeadingsLine IsNot Nothing)
                If haveContinuation Then
                    Dim prev = pendingHeadingsLine.TrimEnd()
                    If Not prev.EndsWith(",") Then
                        ' The error is raised against the earlier line, because that is where the
                        ' comma is missing.
                        Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 13", grp.Name, pendingHeadingsLineNo, "", "Continued HEADINGS line must end with a comma.", "", path))
                    End If
                End If
                ' Example: "*HOLE_ID","*XYZ_A", parses to three items, the last one empty.
                ' Trimming leaves two, so a continuation comma never becomes a blank heading.
                Dim items = ParseCsvLine(line)
                ' Removing trailing empty values
                TrimTrailingEmpty(items)
                ' A continuation whose first value is empty, e.g. "","*B", is reported and none of
                ' its headings are kept. It still becomes the pending line, so the line after it
                ' is checked against it.
                If haveContinuation AndAlso items.Count > 0 AndAlso items(0).Length = 0 Then
                    Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 13", grp.Name, origLine(idx), "", "Continued HEADINGS line must not start with a comma (remove the leading empty value).", "", path))
                    pendingHeadingsLine = line
                    pendingHeadingsLineNo = origLine(idx)
                    idx += 1
                    Continue While
                End If
                ' Each non-empty token gets every check that applies, so one bad token can raise
                ' Rules 11, 5/11/23 and 23 together; "HOLE_ID" without its star raises the first
                ' two. Empty tokens that sit between other values, as in "*A","","*B", are
                ' reported but are still added to Headings.
                For Each token In items
                    If token = "" Then
                        Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 13", grp.Name, origLine(idx), "", "Empty HEADINGS token detected (check for stray comma).", "", path))
                    Else
                        If Not token.StartsWith("*") Then
                            Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 11", grp.Name, origLine(idx), token, "HEADING must start with '*'.", token, path))
                        End If
                        If Not HeadingNameOK.IsMatch(token) Then
                            Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 5/11/23", grp.Name, origLine(idx), token, "HEADING name contains invalid characters.", token, path))
                        End If

                        If token.StartsWith("*?") AndAlso Not NonStdHeadingOK.IsMatch(token) Then
                            Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 23", grp.Name, origLine(idx), token, "Non-standard heading must be *? + up to 9 chars [A-Z0-9_].", token, path))
                        End If
                    End If
                Next
                ' Record headings from this physical line
                grp.Headings.AddRange(items)
                ' The line becomes the pending one whether or not it had errors. Its headings were
                ' added regardless, so data rows are counted against the headings actually
                ' written.
                pendingHeadingsLine = line
                pendingHeadingsLineNo = origLine(idx)
                idx += 1
            End While
            ' Only the last heading line of the block is checked here. The continuation check
            ' above already required every earlier line to end with a comma.
            If pendingHeadingsLine IsNot Nothing AndAlso pendingHeadingsLine.TrimEnd().EndsWith(",") Then
                Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 13", grp.Name, pendingHeadingsLineNo, "", "Final HEADINGS line must not end with a comma.", "", path))
                ' Drop the bogus empty heading created above, continuing on.
                If grp.Headings.Count > 0 AndAlso grp.Headings.Last() = "" Then
                    grp.Headings.RemoveAt(grp.Headings.Count - 1)
                End If
            End If

            ' With no heading line at all the group keeps zero headings. Every data row then fails
            ' the column-count check, because ParseCsvLine always returns at least one value.
            If grp.Headings.Count = 0 Then
                Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 4", grp.Name, grp.StartLine, "", "Missing HEADINGS after group name.", "", path))
            End If
            If grp.Headings.Count > 60 Then
                Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 17", grp.Name, grp.StartLine, "", "Group has " & grp.Headings.Count.ToString() & " headings (max 60).", "", path))
            End If

            ' hasUnits is False for the four definition groups ABBR, CODE, DICT and UNIT, which
            ' may leave out <UNITS>. It is read only when no <UNITS> line follows the headings.
            Dim hasUnits As Boolean = Not {"ABBR", "CODE", "DICT", "UNIT"}.Contains(grp.BaseName, StringComparer.OrdinalIgnoreCase)

            ' unitTokens collects unit values from every <UNITS> line in heading order. They are
            ' padded or cut to the heading count further down.
            Dim unitTokens As New List(Of String)
            Dim pendingUnitsLine As String = Nothing
            Dim pendingUnitsLineNo As Integer = -1

            ' Only a line that starts with a quote and the exact text <UNITS> opens the block.
            ' This prefix test is case-sensitive, while the marker removal below ignores case.
            If idx < nonBlank.Count AndAlso nonBlank(idx).StartsWith("""<UNITS>") Then
                While idx < nonBlank.Count AndAlso nonBlank(idx).StartsWith("""<UNITS>")
                    Dim line = nonBlank(idx)
                    If Not IsQuotedCsvLine(line, allowTrailingComma:=True) Then
                        Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 8", grp.Name, origLine(idx), "", "UNITS line is not fully quoted CSV.", "", path))
                    End If
                    If LooksLikeWrongDelimiter(line) Then
                        Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 9", grp.Name, origLine(idx), "", "UNITS line appears to use ';' instead of commas.", "", path))
                    End If
                    If line.Length > 240 Then
                        Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 12", grp.Name, origLine(idx), "", "UNITS line exceeds 240 characters; use continuation.", "", path))
                    End If
                    ' As with headings, every <UNITS> line after the first continues the one
                    ' before it.
                    Dim haveUnitContinuation = (pendingUnitsLine IsNot Nothing)
                    If haveUnitContinuation Then
                        Dim prev = pendingUnitsLine.TrimEnd()
                        If Not prev.EndsWith(",") Then
                            ' Reported against the earlier line, which is the one lacking the
                            ' comma.
                            Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 18a", grp.Name, pendingUnitsLineNo, "", "Continued UNITS line must end with a comma.", "", path))
                        End If
                    End If
                    ' Parse CSV line; ensure first token is <UNITS>
                    Dim items = ParseCsvLine(line)
                    ' Blanking the marker keeps positions aligned. In "<UNITS>","","m" the marker
                    ' sits under the first heading, so unitTokens(2) = "m" pairs with Headings(2).
                    ' On a continued line the marker stands under no heading and is removed.
                    If items.Count > 0 AndAlso String.Equals(items(0), "<UNITS>", StringComparison.OrdinalIgnoreCase) Then
                        If haveUnitContinuation Then items.RemoveAt(0) Else items(0) = ""
                    End If
                    ' Only the empty value after a trailing comma is removed. Blank units before it
                    ' keep their places, so the next line's units stay aligned.
                    If line.TrimEnd().EndsWith(",") Then items.RemoveAt(items.Count - 1)
                    ' A continuation whose first unit is empty is reported and its units are not
                    ' added. It still becomes the pending line for the next comma check.
                    If haveUnitContinuation AndAlso items.Count > 0 AndAlso items(0).Length = 0 Then
                        Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 18a", grp.Name, origLine(idx), "", "Continued UNITS line must not start with a comma (remove the leading empty value).", "", path))
                        pendingUnitsLine = line
                        pendingUnitsLineNo = origLine(idx)
                        idx += 1
                        Continue While
                    End If
                    ' Example: the first line "<UNITS>","","m", gives "", "", "m", and a
                    ' continuation "<UNITS>","kN" gives "kN" once the marker is removed, so
                    ' unitTokens becomes "", "", "m", "kN" for four headings.
                    unitTokens.AddRange(items)
                    pendingUnitsLine = line
                    pendingUnitsLineNo = origLine(idx)
                    idx += 1
                End While
                ' Only the last <UNITS> line is checked for a trailing comma; earlier lines were
                ' required to have one.
                If pendingUnitsLine IsNot Nothing AndAlso pendingUnitsLine.TrimEnd().EndsWith(",") Then
                    Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 18a", grp.Name, pendingUnitsLineNo, "", "Final UNITS line must not end with a comma.", "", path))
                    ' Trim any trailing empty token introduced
                    If unitTokens.Count > 0 AndAlso unitTokens.Last() = "" Then
                        unitTokens.RemoveAt(unitTokens.Count - 1)
                    End If
                End If
            Else
                If hasUnits Then
                    ' Points at the line where <UNITS> was expected. At the end of the file it
                    ' falls back to the last non-blank line.
                    Dim issueLine = If(idx < origLine.Count, origLine(idx), If(origLine.Count > 0, origLine.Last(), 1))
                    Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 18", grp.Name, issueLine, "", "Missing <UNITS> line(s) after HEADINGS.", "", path))
                End If
            End If
            Dim units As New List(Of String)
            ' Units are aligned one to one with Headings: missing trailing units become "" and
            ' extra units are dropped. Example: three headings with unitTokens "", "m" give units
            ' "", "m", "".
            For i = 0 To grp.Headings.Count - 1
                If unitTokens.Count > i Then
                    units.Add(unitTokens(i))
                Else
                    units.Add("")
                End If
            Next
            ' From here on grp.Units(c) exists for every heading c, which the per-cell type check
            ' depends on.
            grp.Units = units
            ' End Read <UNITS> (with continuation)

            ' Specific rules for header layout
            If grp.BaseName.Equals("PROJ", StringComparison.OrdinalIgnoreCase) Then
                ' For PROJ groups, HOLE_ID is not required in position 0.
                If grp.Headings.Count > 0 AndAlso Not grp.Headings(0).Equals("*PROJ_ID", StringComparison.OrdinalIgnoreCase) Then
                    Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 6a", grp.Name, grp.StartLine, grp.Headings(0), "First heading in **PROJ must be *PROJ_ID.", grp.Headings(0), path))
                End If
            ElseIf Not grp.NonStandard AndAlso Not GroupsWithoutHoleId.Contains(grp.BaseName) _
                    AndAlso grp.Headings.Count > 0 AndAlso Not grp.Headings(0).Equals("*HOLE_ID", StringComparison.OrdinalIgnoreCase) Then
                ' For non-standard groups this check is done later, as it depends on whether there is a HOLE_ID key heading defined in the DICT group. 
                Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 6a", grp.Name, grp.StartLine, grp.Headings(0), "First heading should be *HOLE_ID.", grp.Headings(0), path))
            End If

            ' The layout key is the headings joined with '|' exactly as written, so any difference
            ' in case or order counts as a different layout. Only the first occurrence of each
            ' base name is stored, and later occurrences are compared with it.
            Dim layout = String.Join("|", grp.Headings)
            Dim prevLayout As String = Nothing
            If groupLayouts.TryGetValue(grp.BaseName, prevLayout) Then
                If Not String.Equals(prevLayout, layout, StringComparison.Ordinal) Then
                    Issues.Add(MakeIssue("WARNING", "Rule 16", grp.Name, grp.StartLine, "", "Group appears again with different HEADINGS layout (allowed by spec, but may confuse downstream tools).", "", path))
                End If
            Else
                groupLayouts(grp.BaseName) = layout
            End If

            ' Read data rows. <CONT> lines are AGS continuation rows - the
            ' values following <CONT> belong to the same logical data row.
            ' We collapse those into the append here so the per-row checks
            ' below operate on full logical rows.
            Dim candidateRows As New List(Of List(Of String))
            ' candidateRowLines(i) is the file line of the first physical line of
            ' candidateRows(i). Continuation lines add no entries, so row issues point at the line
            ' where the row starts.
            Dim candidateRowLines As New List(Of Integer)
            ' Every line up to the next "**" line is read as data, including any later <UNITS>
            ' line or heading-style line.
            Do While idx < nonBlank.Count AndAlso Not nonBlank(idx).StartsWith("""**")
                Dim line = nonBlank(idx)
                ' Data lines may not end with a trailing comma: allowTrailingComma is False here,
                ' unlike for heading and units lines.
                If Not IsQuotedCsvLine(line, allowTrailingComma:=False) Then
                    Issues.Add(MakeIssue("ERROR", "Rule 8", grp.Name, origLine(idx), "", "Line is not fully quoted CSV (every value must be enclosed in quotes).", "", path))
                End If
                If LooksLikeWrongDelimiter(line) Then
                    Issues.Add(MakeIssue("ERROR", "Rule 9", grp.Name, origLine(idx), "", "Line appears to use ';' instead of commas. Expected comma-separated values.", "", path))
                End If
                If line.Length > 240 Then
                    Issues.Add(MakeIssue("ERROR", "Rule 12", grp.Name, origLine(idx), "", "Data line exceeds 240 characters; use <CONT> continuation lines.", "", path))
                End If
                Dim cols = ParseCsvLine(line)

                ' <CONT> is matched in the first value only, ignoring case. Such a line never
                ' starts a new logical row.
                If cols.Count > 0 AndAlso String.Equals(cols(0), "<CONT>", StringComparison.OrdinalIgnoreCase) Then
                    ' Only rows of the current group count. A <CONT> line before the group's first
                    ' data row has nothing to join to, so it is reported and dropped.
                    If candidateRows.Count = 0 Then
                        Issues.Add(MakeIssue("ERROR", "Rule 14", grp.Name, origLine(idx), "", "Encountered <CONT> without a preceding data row.", "", path))
                    Else
                        ' Concatenate the continuation row's values onto the
                        ' most-recently-appended candidate row.
                        Dim target = candidateRows(candidateRows.Count - 1)
                        ' maxCols is the last column index that exists both on the <CONT> line and
                        ' in the headings, so values beyond the headings are discarded. Column 0
                        ' is skipped because it holds the marker itself.
                        Dim maxCols = Math.Min(cols.Count - 1, grp.Headings.Count - 1)
                        ' A short target row is padded so every merged column has a place.
                        While target.Count <= maxCols
                            target.Add("")
                        End While
                        ' Values are joined with no separator. Example: row "BH1","Clay with",""
                        ' followed by "<CONT>","sand","x" under three headings gives "BH1","Clay
                        ' withsand","x", so any spacing must already be in the source.
                        For c = 1 To maxCols
                            Dim contVal = cols(c).Trim()
                            ' An empty continuation value leaves the target cell unchanged.
                            If contVal = "" Then Continue For
                            If target(c) = "" Then
                                target(c) = contVal
                            Else
                                target(c) &= contVal
                            End If
                        Next
                    End If
                Else
                    ' Starts a new logical row. This is the same list object that later <CONT>
                    ' lines change and that is finally stored in grp.Rows.
                    candidateRows.Add(cols)
                    candidateRowLines.Add(origLine(idx))
                End If
                idx += 1
            Loop

            ' The checks run on logical rows after all <CONT> merging, so a wrapped value is
            ' validated as a whole.
            For r = 0 To candidateRows.Count - 1
                Dim cols = candidateRows(r)
                Dim lineNo = candidateRowLines(r)

                ' After this block every row has exactly Headings.Count values, which later passes
                ' rely on when they index Rows(i)(col) directly. Example: a row with 5 values
                ' under 4 headings is reported once and cut to 4, and a row with 3 values is
                ' padded with one "".
                If cols.Count <> grp.Headings.Count Then
                    Issues.Add(MakeIssue("ERROR", "Rule 14/17", grp.Name, lineNo, "", $"Data column count ({cols.Count}) does not match HEADINGS count ({grp.Headings.Count}).", "", path))
                    If cols.Count < grp.Headings.Count Then
                        ' Pad row to expected length
                        While cols.Count < grp.Headings.Count
                            cols.Add("")
                        End While
                    ElseIf cols.Count > grp.Headings.Count Then
                        ' Trimming row
                        While cols.Count > grp.Headings.Count
                            cols.RemoveAt(cols.Count - 1)
                        End While
                    End If
                End If

                ' Rule 15 warns about a placeholder such as "NULL", "N/A" or "-" used instead of
                ' an empty value. Definition groups are exempt through ShouldCheckNullLiteral, and
                ' "NA" under CNMT_TYPE or ICCT_TYPE is exempt because CheckCodeReferences
                ' validates it as a code instead.
                For c = 0 To cols.Count - 1
                    If ShouldCheckNullLiteral(grp, grp.Headings(c)) AndAlso IsAllowedNullLiteral(cols(c)) _
                            AndAlso Not IsCodeNullLiteralBypass(grp.Headings(c), cols(c)) Then
                        Issues.Add(MakeIssue("WARNING", "Rule 15", grp.Name, lineNo, grp.Headings(c), "Nulls must be encoded as empty quotes (""""). Found placeholder literal.", cols(c), path))
                    End If
                Next

                ' Type check for each cell. It is skipped for text-type headings, empty cells,
                ' placeholders already reported and blank units. Otherwise a date-like unit needs
                ' a parseable date or time, and any other unit not on the exclusion list needs a
                ' number.
                For c = 0 To grp.Headings.Count - 1
                    Dim heading = grp.Headings(c)
                    Dim unitText = grp.Units(c)
                    Dim v = If(c < cols.Count, cols(c).Trim(), "")
                    ' The heading is normalised before the text-type lookup, so "*CONG_INCD" and
                    ' "*?CONG_INCD" both match.
                    Dim headingBaseName = NormalizeAgsName(heading)

                    ' Skip validation for text-type columns like CONG_INCD and ISTR_DIR
                    If TextTypeHeadings.Contains(headingBaseName) Then
                        Continue For
                    End If

                    If v = "" Then Continue For

                    ' NULL literals have already been reported above. Do not also report
                    ' the accepted null placeholder as a row-level format error.
                    If ShouldCheckNullLiteral(grp, heading) AndAlso IsAllowedNullLiteral(v) Then
                        Continue For
                    End If

                    ' No unit means no type to enforce, so definition groups without <UNITS> are
                    ' never type-checked here.
                    If String.IsNullOrWhiteSpace(unitText) Then
                        Continue For
                    End If

                    Dim normalisedUnit = unitText.Trim()
                    ' The date test comes first. IsNumericUnit also excludes date units, so a unit
                    ' such as "hh:mm" never reaches the numeric test.
                    If IsDateUnit(normalisedUnit) Then
                        ' IsDateForUnit does not hold the value to the unit's own pattern: any
                        ' listed date or time format, or a general invariant-culture parse, is
                        ' accepted. Example: under unit "dd/mm/yyyy", the value "2021-03-04"
                        ' passes through the "yyyy-MM-dd" format.
                        If Not IsDateForUnit(v, normalisedUnit) Then
                            Issues.Add(MakeIssue("ERROR", "Rule 7 (date)", grp.Name, lineNo, heading, "Invalid date/time value; expected format " & normalisedUnit & ".", v, path))
                        End If
                    ElseIf IsNumericUnit(normalisedUnit) Then
                        ' Example: under unit "m", "12.5" passes, while "12.5m" fails both the
                        ' pattern and Double.TryParse.
                        If Not IsNumericValue(v) Then
                            Issues.Add(MakeIssue("ERROR", "Rule 7 (numeric)", grp.Name, lineNo, heading, $"Non-numeric value in numeric column (unit={normalisedUnit}).", v, path))
                        End If
                    End If
                Next
                ' Every logical row is stored, padded or cut, together with its start line. Rows
                ' and RowLineNumbers stay index-aligned for every later pass.
                grp.Rows.Add(cols)
                grp.RowLineNumbers.Add(lineNo)
            Next

            ' Standard groups are checked against the built-in key map now. Non-standard groups
            ' wait for CheckDictReferences, which needs the whole **DICT group first.
            If Not grp.NonStandard Then
                EnforceKeyUniqueness(grp, Issues, path)
            End If

            ' Groups are kept in file order, so the later FindIndex and FirstOrDefault lookups by
            ' base name pick the first occurrence.
            groups.Add(grp)
        End While

        ' This must follow parsing, because it needs every group's StartLine to give the
        ' byte-level Rule 1 issues their group names.
        AttachGroupFieldToRule1Issues(groups, Issues)
        ' Runs the ABBR, CODE, DICT and UNIT passes and the unused-definition pass in that order
        ' over the finished groups.
        RunCrossReferenceChecks(groups, Issues, path)

        Dim hasProj As Boolean = groups.Any(Function(g) g.BaseName.Equals("PROJ", StringComparison.OrdinalIgnoreCase))
        Dim hasUnit As Boolean = groups.Any(Function(g) g.BaseName.Equals("UNIT", StringComparison.OrdinalIgnoreCase))
        Dim hasAbbr As Boolean = groups.Any(Function(g) g.BaseName.Equals("ABBR", StringComparison.OrdinalIgnoreCase))
        Dim hasDict As Boolean = groups.Any(Function(g) g.BaseName.Equals("DICT", StringComparison.OrdinalIgnoreCase))

        If Not hasProj Then
            Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 19", "", 0, "", "Missing **PROJ group.", "", path))
        End If
        If Not hasUnit Then
            Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 18b", "", 0, "", "Missing **UNIT group.", "", path))
        End If
        If Not hasAbbr Then
            Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 20", "", 0, "", "Missing **ABBR group.", "", path))
        End If
        ' Any "*?" heading anywhere, even inside a standard group, also makes **DICT required.
        Dim hasNonStandardHeading As Boolean = groups.Any(Function(g) g.Headings.Any(Function(h) h.StartsWith("*?")))
        If hasNonStandard OrElse hasNonStandardHeading Then
            If Not hasDict Then
                Issues.Add(IssueFactory.MakeIssue("ERROR", "Rules 21–23", "", 0, "", "Non-standard groups/headings used but **DICT group is missing.", "", path))
            End If
        End If

        ' Check for mandatory CODE group
        Dim hasCode As Boolean = groups.Any(Function(g) g.BaseName.Equals("CODE", StringComparison.OrdinalIgnoreCase))
        ' CODE is required by a **CNMT group or by a user-defined **?ICCT group; a standard-named
        ' **ICCT does not trigger it. CheckCodeReferences separately reports each affected cell.
        If groups.Any(Function(g) g.BaseName.Equals("CNMT", StringComparison.OrdinalIgnoreCase)) OrElse
           groups.Any(Function(g) g.NonStandard AndAlso g.BaseName.Equals("ICCT", StringComparison.OrdinalIgnoreCase)) Then
            If Not hasCode Then
                Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 25", "", 0, "", "**CODE group required when **CNMT or **?ICCT are used.", "", path))
            End If
        End If

        ' Duplicate key checks for first-class top-level keys
        Dim projIdx = groups.FindIndex(Function(g) g.BaseName.Equals("PROJ", StringComparison.OrdinalIgnoreCase))
        ' Only the first **PROJ group is checked. Empty ids are ignored and case is ignored, so
        ' "P1" and "p1" count as duplicates.
        If projIdx >= 0 Then
            Dim g = groups(projIdx)
            Dim pidx = g.Headings.FindIndex(Function(h) h.Equals("*PROJ_ID", StringComparison.OrdinalIgnoreCase))
            If pidx >= 0 Then
                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For i = 0 To g.Rows.Count - 1
                    Dim v = g.Rows(i)(pidx).Trim()
                    If v <> "" AndAlso Not seen.Add(v) Then
                        Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 6b", g.Name, g.RowLineNumbers(i), "*PROJ_ID", "Duplicate *PROJ_ID within **PROJ.", v, path))
                    End If
                Next
            End If
        End If

        ' validHoleIds serves both as the duplicate detector and as the set of known ids for the
        ' reference check below. It is filled only from the first **HOLE group.
        Dim holeIdx = groups.FindIndex(Function(g) g.BaseName.Equals("HOLE", StringComparison.OrdinalIgnoreCase))
        Dim validHoleIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If holeIdx >= 0 Then
            Dim g = groups(holeIdx)
            Dim hidIdx = g.Headings.FindIndex(Function(h) h.Equals("*HOLE_ID", StringComparison.OrdinalIgnoreCase))
            If hidIdx >= 0 Then
                For i = 0 To g.Rows.Count - 1
                    Dim v = g.Rows(i)(hidIdx).Trim()
                    If v <> "" AndAlso Not validHoleIds.Add(v) Then
                        Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 6b", g.Name, g.RowLineNumbers(i), "*HOLE_ID", "Duplicate *HOLE_ID within **HOLE.", v, path))
                    End If
                Next
            End If
        End If

        ' Check HOLE_ID references in all other groups (should reference valid HOLE_ID from HOLE group)
        ' Only check top-level HOLE_ID fields, not sub-level fields like LOCA_ID, SAMP_ID, etc.
        If holeIdx >= 0 AndAlso validHoleIds.Count > 0 Then
            ' This block is skipped when **HOLE is absent or yields no ids. Non-standard groups
            ' are left to CheckCustomParentReferences. The **HOLE group itself is scanned too, but
            ' all its non-blank ids are already in the set.
            For Each otherGrp In groups
                ' Find HOLE_ID column in this group
                If Not otherGrp.NonStandard AndAlso Not GroupsWithoutHoleId.Contains(otherGrp.BaseName) Then
                    Dim holeIdIdx = FindHoleIdHeadingIndex(otherGrp)
                    If holeIdIdx >= 0 Then
                        For i = 0 To otherGrp.Rows.Count - 1
                            Dim holeId = otherGrp.Rows(i)(holeIdIdx).Trim()
                            ' Blank and <CONT> values are not treated as references, and the
                            ' lookup ignores case.
                            If holeId <> "" AndAlso Not holeId.Equals("<CONT>", StringComparison.OrdinalIgnoreCase) AndAlso Not validHoleIds.Contains(holeId) Then
                                Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 6c", otherGrp.Name, otherGrp.RowLineNumbers(i), "*HOLE_ID", "References HOLE_ID not defined in **HOLE.", holeId, path))
                            End If
                        Next
                    End If
                End If
            Next
        End If

        ' 8.3 file-name check for FILE_NAME (base + extension)
        Dim fileIdx = groups.FindIndex(Function(g) g.BaseName.Equals("FILE", StringComparison.OrdinalIgnoreCase))
        ' Only the first **FILE group and its *FILE_NAME column are checked; blank and <CONT>
        ' cells are skipped.
        If fileIdx >= 0 Then
            Dim g = groups(fileIdx)
            Dim fileNameIdx = g.Headings.FindIndex(Function(h) h.Equals("*FILE_NAME", StringComparison.OrdinalIgnoreCase))
            If fileNameIdx >= 0 Then
                For i = 0 To g.Rows.Count - 1
                    Dim v = g.Rows(i)(fileNameIdx).Trim()
                    If v = "" OrElse v.Equals("<CONT>", StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' Expect strictly 8.3 (base ≤ 8, ext ≤ 3)
                    Dim parts = v.Split("."c)
                    ' Splitting on '.' must give exactly two parts. Example: "LOG01.PDF" passes;
                    ' "LOG.01.PDF" gives three parts, and "LONGNAME1.PDF" has a nine-character
                    ' base, so both are errors.
                    If parts.Length <> 2 Then
                        Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 24", g.Name, g.RowLineNumbers(i), "*FILE_NAME", "FILE name must be 8.3 (exactly one dot).", v, path))
                    Else
                        Dim baseName = parts(0)
                        Dim ext = parts(1)
                        If baseName.Length > 8 OrElse ext.Length > 3 Then
                            Issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 24", g.Name, g.RowLineNumbers(i), "*FILE_NAME", "8.3 filename required (name≤8, ext≤3).", v, path))
                        End If
                    End If
                Next
            End If
        End If

        'Version check
        ' Only 3 / 3.x / 3.xx acceptable
        projIdx = groups.FindIndex(Function(g) g.BaseName.Equals("PROJ", StringComparison.OrdinalIgnoreCase))
        ' Only the first data row of the first **PROJ group is read for the version.
        If projIdx >= 0 Then
            Dim g = groups(projIdx)
            Dim ver = g.Headings.FindIndex(Function(h) h.Equals("*PROJ_AGS", StringComparison.OrdinalIgnoreCase))
            If ver >= 0 AndAlso g.Rows.Count > 0 Then
                Dim txt = g.Rows(0)(ver).Trim()
                If String.IsNullOrEmpty(txt) Then
                    Issues.Add(IssueFactory.MakeIssue("ERROR", "Version", g.Name, g.RowLineNumbers(0), "*PROJ_AGS", "Missing AGS version in *PROJ_AGS (expected 3 / 3.x / 3.xx).", txt, path))
                Else
                    Dim lower = txt.ToLowerInvariant()
                    ' parse numeric part (e.g. "3.19 ...")
                    Dim m = Regex.Match(lower, "^\s*([0-9]+(?:\.[0-9]{1,2})?)")
                    Dim ok As Boolean = False
                    ' The leading number keeps at most two decimals and must then be 3, 3.x or
                    ' 3.xx. Example: "3.1" passes, "4.0" is captured and fails, and "v3" has no
                    ' leading digit, so only the "3rd" fallback could accept it.
                    If m.Success Then
                        ' allow exactly 3, 3.x or 3.xx
                        ok = Regex.IsMatch(m.Groups(1).Value, "^3(?:\.[0-9]{1,2})?$")
                    End If
                    ' also accept text like "3rd edition" only if no stronger numeric format
                    If Not ok AndAlso (lower.Contains("3rd edition") OrElse lower.StartsWith("3rd")) Then
                        ok = True
                    End If
                    If Not ok Then
                        Issues.Add(IssueFactory.MakeIssue("ERROR", "Version", g.Name, g.RowLineNumbers(0), "*PROJ_AGS", "Unsupported AGS version. Only 3 / 3.x / 3.xx is accepted.", txt, path))
                    End If
                End If
            Else
                ' Reached both when *PROJ_AGS is absent and when **PROJ has no data rows. It is
                ' reported at the group line because there is no row to cite.
                Issues.Add(IssueFactory.MakeIssue("ERROR", "Version", g.Name, g.StartLine, "*PROJ_AGS", "Missing *PROJ_AGS heading in **PROJ (required to verify version).", "", path))
            End If
        End If

        Return Issues
    End Function

    Private Shared Function GetLineColumnFromByteOffset(bytes As Byte(), offset As Integer) As Tuple(Of Integer, Integer)
        Dim line As Integer = 1
        Dim col As Integer = 1
        For i As Integer = 0 To Math.Min(offset - 1, bytes.Length - 1)
            If bytes(i) = 10 Then ' LF
                line += 1
                col = 1
            ElseIf bytes(i) = 13 Then ' CR, ignore
            Else
                col += 1
            End If
        Next
        Return Tuple.Create(line, col)
    End Function

    ''' <summary>
    ''' Builds a display form of a single byte for the Rule 1 message. A few bytes are mapped
    ''' directly, any other byte is decoded alone with code page 1252, and if that fails the hex
    ''' text is returned. Only the byte at offset is read, so a character stored in several bytes is
    ''' shown from its first byte alone.
    ''' </summary>
    Private Shared Function GetNonAsciiCharacter(bytes As Byte(), offset As Integer) As String
        Dim b As Byte = bytes(offset)
        ' Common Windows-1252 mappings for high-ASCII bytes.
        Select Case b
            Case &HB0
                Return "°"
            Case &H96
                Return "–"
            Case &H97
                Return "—"
            Case &H91
                Return "‘"
            Case &H92
                Return "’"
            Case &H93
                Return ChrW(&H201C)
            Case &H94
                Return ChrW(&H201D)
            Case Else
                ' Encoding.GetEncoding(1252) throws when that code page is not available to the
                ' runtime. The Catch turns that into "0x" followed by two hex digits.
                Try
                    Return Encoding.GetEncoding(1252).GetString(New Byte() {b})
                Catch
                    Return "0x" & b.ToString("X2")
                End Try
        End Select
    End Function

    ''' <summary>
    ''' Copies its eight arguments into a new ValidationIssue field by field, with no checks or
    ''' defaults.
    ''' </summary>
    Private Shared Function MakeIssue(sev As String, ruleRef As String, grp As String, line As Integer, fieldName As String, msg As String, value As String, src As String) As ValidationIssue
        Return New ValidationIssue() With {
            .Severity = sev,
            .RuleRef = ruleRef,
            .GroupName = grp,
            .LineNumber = line,
            .FieldName = fieldName,
            .Message = msg,
            .CellValue = value,
            .SourcePath = src
        }
    End Function

    ''' <summary>
    ''' Splits one physical line on the commas that lie outside quotes. Quotes are not kept, a
    ''' doubled quote inside a quoted value gives one literal quote, and text outside quotes, such
    ''' as spaces after a comma, stays in the value. The result always has one more item than there
    ''' are separating commas, so an empty line gives one empty string. Example: "a","b""c", gives
    ''' a, b"c and an empty last item.
    ''' </summary>
    Friend Shared Function ParseCsvLine(line As String) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New StringBuilder()
        Dim inQuotes As Boolean = False

        Dim i As Integer = 0
        While i < line.Length
            Dim ch As Char = line(i)
            If inQuotes Then
                If ch = """"c Then
                    If i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        ' Escaped quote → add one " and skip over the next
                        current.Append(""""c)
                        i += 1
                    Else
                        ' Closing quote
                        inQuotes = False
                    End If
                Else
                    current.Append(ch)
                End If
            Else
                If ch = """"c Then
                    inQuotes = True
                ElseIf ch = ","c Then
                    result.Add(current.ToString())
                    current.Clear()
                Else
                    current.Append(ch)
                End If
            End If
            i += 1
        End While

        ' Add last value after final comma
        result.Add(current.ToString())
        Return result
    End Function

    ''' <summary>
    ''' Trims the text, then removes one leading and one trailing quote only when both are present;
    ''' inner quotes are left alone.
    ''' </summary>
    Private Shared Function Unquote(s As String) As String
        s = s.Trim()
        If s.StartsWith("""") AndAlso s.EndsWith("""") Then s = s.Substring(1, s.Length - 2)
        Return s
    End Function

    ''' <summary>
    ''' Used only by CheckUnitReferences to pick the UNIT rows worth a pattern check. A unit counts
    ''' as date-like when it contains "dd", "yy", "hh" or ':' in any case, e.g. "yyyy-mm-dd" or
    ''' "hh:mm"; "mm" alone does not qualify, and blank text is never date-like.
    ''' </summary>
    Private Shared Function LooksLikeDateUnit(u As String) As Boolean
        ' decide if unit text looks like a date/time format containing dd/yy/hh
        If String.IsNullOrWhiteSpace(u) Then Return False
        u = u.Trim().ToLowerInvariant()
        If u.Contains("dd") OrElse u.Contains("yy") Then Return True
        If u.Contains("hh") OrElse u.Contains(":") Then Return True
        If u = "hhmm" OrElse u = "hhmmss" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' After lower-casing, accepts day-month-year, month-day-year and year-month-day forms with
    ''' '/', '-' or '.' separators, day-"mmm"-year, and hh:mm, hh:mm:ss, hhmm and hhmmss. Example:
    ''' "dd/mm/yyyy" matches the first pattern, while "yyyy-mm-ddThh:mm" matches none and is
    ''' reported by the caller.
    ''' </summary>
    Private Shared Function IsRecognizedDateUnitFormat(u As String) As Boolean
        If String.IsNullOrWhiteSpace(u) Then Return False
        u = u.Trim().ToLowerInvariant()

        Dim patterns As String() = {
            "^(d{1,2})[\/\-.](m{1,2})[\/\-.](y{2}|y{4})$", ' dd/mm/yyyy, d/m/yy, etc.
            "^(m{1,2})[\/\-.](d{1,2})[\/\-.](y{2}|y{4})$", ' mm/dd/yyyy, m/d/yy, etc.
            "^(y{4})[\/\-.](m{1,2})[\/\-.](d{1,2})$", ' yyyy-mm-dd, etc.
            "^(d{1,2})[\/\-.](mmm)[\/\-.](y{4})$", ' dd-mmm-yyyy, d-mmm-yyyy, etc.
            "^(hh):mm(:ss)?$", ' hh:mm or hh:mm:ss
            "^(hh)mm(ss)?$"                             ' hhmm or hhmmss
        }

        For Each pattern In patterns
            If Regex.IsMatch(u, pattern, RegexOptions.IgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Gives the same answer as LooksLikeDateUnit for every input. It classifies column units for
    ''' the value checks and keeps date units out of IsNumericUnit.
    ''' </summary>
    Private Shared Function IsDateUnit(unit As String) As Boolean
        If unit Is Nothing Then Return False
        Dim u = unit.Trim().ToLowerInvariant()
        ' Heuristic: units expressed as date/time composites of dd/yyyy/hh etc.
        If u.Contains("dd") OrElse u.Contains("yy") Then Return True
        If u.Contains("hh") OrElse u.Contains(":") Then Return True
        If u = "hhmm" OrElse u = "hhmmss" Then Return True
        Return False
    End Function

    Private Shared ReadOnly DateFormats_DDMMYYYY As String() = {
        "dd/MM/yyyy", "d/M/yyyy"
    }
    Private Shared ReadOnly DateFormats_DDMMYY As String() = {
        "dd/MM/yy", "d/M/yy"
    }
    Private Shared ReadOnly TimeFormats_HHMM As String() = {
        "HH:mm"
    }
    Private Shared ReadOnly TimeFormats_HHMMSS As String() = {
        "HH:mm:ss"
    }

    ' Generalised (Generic) date and time formats; used when the unit is recognised as a date/time but the specific format is not known, e.g. "dd/mm/yyyy" or "d/m/yy"
    Private Shared ReadOnly DateFormatsGeneral As String() = {
        "dd/MM/yyyy", "d/M/yyyy", "MM/dd/yyyy", "M/d/yyyy",
        "dd-MM-yyyy", "d-M-yyyy", "MM-dd-yyyy", "M-d-yyyy",
        "dd.MM.yyyy", "d.M.yyyy", "MM.dd.yyyy", "M.d.yyyy",
        "dd/MM/yy", "d/M/yy", "MM/dd/yy", "M/d/yy",
        "dd-MM-yy", "d-M-yy", "MM-dd-yy", "M-d-yy",
        "yyyy-MM-dd", "yyyy/MM/dd", "yyyy.MM.dd",
        "dd-MMM-yyyy", "d-MMM-yyyy"
    }
    ''' <summary>
    ''' Combined with DateFormatsGeneral into one list on every call to IsDateForUnit. The "H" forms
    ''' accept one-digit hours such as "9:05", and the ".fff" forms need exactly three fraction
    ''' digits.
    ''' </summary>
    Private Shared ReadOnly TimeFormatsGeneral As String() = {
        "HH:mm", "H:mm", "HH:mm:ss", "H:mm:ss",
        "HHmm", "Hmm", "HHmmss",
        "HH:mm:ss.fff", "H:mm:ss.fff"
    }

    ''' <summary>
    ''' Returns True for blank values and non-date units, so callers can call it on any cell.
    ''' Otherwise it tries an exact parse against all the general date and time formats at once,
    ''' then falls back to DateTime.TryParse under the invariant culture. The unit only decides
    ''' whether the check applies, not which format is required.
    ''' </summary>
    Private Shared Function IsDateForUnit(value As String, unit As String) As Boolean
        ' Empty values and non-date units are not checked here
        If String.IsNullOrWhiteSpace(value) Then Return True
        If unit Is Nothing Then Return True
        If Not IsDateUnit(unit) Then Return True

        Dim dt As DateTime

        If DateTime.TryParseExact(value, DateFormatsGeneral.Concat(TimeFormatsGeneral).ToArray(), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then
            Return True
        End If
        Return DateTime.TryParse(value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt)
    End Function

    ''' <summary>
    ''' The pattern is tried first. Double.TryParse with NumberStyles.Float and the invariant
    ''' culture then also accepts forms the pattern rejects, such as leading or trailing white
    ''' space, while still rejecting group separators as in "1,000".
    ''' </summary>
    Private Shared Function IsNumericValue(v As String) As Boolean
        If NumericRegex.IsMatch(v) Then Return True
        Dim d As Double

        Return Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
    End Function

    Private Shared Sub EnforceKeyUniqueness_old(grp As AgsGroup,
                                            issues As List(Of ValidationIssue),
                                            srcPath As String)

        ' 1. Does this group have any KeyDef entries?
        Dim keys As List(Of KeyUniqueMap.KeyDef) = Nothing
        If Not KeyUniqueMap.KeysByGroup.TryGetValue(grp.BaseName, keys) Then Exit Sub

        ' 2. Build column indexes
        Dim keyIdx = New List(Of Integer)
        Dim keyNames = New List(Of String)
        For Each k In keys
            Dim i = grp.Headings.FindIndex(
             Function(h) h.TrimStart("*"c, "?"c).Equals(k.Name,
                                                         StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then
                keyIdx.Add(i) : keyNames.Add(grp.Headings(i))
            End If
        Next
        If keyIdx.Count = 0 Then Exit Sub

        ' 3. Scan rows
        Dim seen = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        For r = 0 To grp.Rows.Count - 1
            Dim vals = New List(Of String)
            For Each ci In keyIdx
                Dim vv = If(ci < grp.Rows(r).Count, grp.Rows(r)(ci), "")
                vals.Add(vv.Trim())
            Next
            Dim joined = String.Join(" | ", vals)

            If seen.ContainsKey(joined) Then
                Dim firstLine = grp.RowLineNumbers(seen(joined))
                Dim gotLine = grp.RowLineNumbers(r)
                Dim keyList = String.Join(", ", keyNames)
                issues.Add(IssueFactory.MakeIssue(
                "ERROR", "Key-Unique", grp.Name, gotLine,
                String.Join("+", keyNames),
                $"Duplicate key combination for {grp.Name}: ({joined}). First at line {firstLine}. Keys used: {keyList}.", joined,
                srcPath))
            Else
                seen(joined) = r
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reports rows of a standard group whose key columns repeat an earlier row. Key names come
    ''' from KeyUniqueMap by base name. A key absent from the headings is left out of the tuple, and
    ''' a group with none of its keys present is not checked. Values are trimmed and joined with " |
    ''' " into one lookup string, and empty key values are compared like any other value.
    ''' </summary>
    Private Shared Sub EnforceKeyUniqueness(grp As AgsGroup,
                                            issues As List(Of ValidationIssue),
                                            srcPath As String)

        ' 1. Does this group have any KeyDef entries?
        Dim keys As List(Of KeyUniqueMap.KeyDef) = Nothing
        If Not KeyUniqueMap.KeysByGroup.TryGetValue(grp.BaseName, keys) Then Exit Sub

        ' 2. Build column indexes
        Dim keyIdx = New List(Of Integer)
        Dim keyNames = New List(Of String)
        For Each k In keys
            ' TrimStart removes any run of '*' and '?', so both "*HOLE_ID" and "*?HOLE_ID" match a
            ' key named HOLE_ID.
            Dim i = grp.Headings.FindIndex(
             Function(h) h.TrimStart("*"c, "?"c).Equals(k.Name,
                                                         StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then
                keyIdx.Add(i) : keyNames.Add(grp.Headings(i))
            End If
        Next
        If keyIdx.Count = 0 Then Exit Sub

        ' Identify the ABBR_HDNG column so we can locate the GEOL_GEO2 rows.
        Dim abbrHdngIdx As Integer = grp.Headings.FindIndex(
            Function(h) h.TrimStart("*"c, "?"c).Equals("ABBR_HDNG", StringComparison.OrdinalIgnoreCase))
        ' Only the **ABBR group splits its rows between two key sets. In every other group the
        ' GEOL_GEO2 test below has no effect.
        Dim isAbbr = grp.BaseName.Equals("ABBR", StringComparison.OrdinalIgnoreCase)

        ' In **ABBR, GEOL_GEO2 rows are tracked in their own, case-sensitive
        ' set of keys; all other rows share the standard set.
        Dim seenStandard = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim seenGeo2 = New Dictionary(Of String, Integer)(StringComparer.Ordinal)

        For r = 0 To grp.Rows.Count - 1
            Dim vals = New List(Of String)
            For Each ci In keyIdx
                Dim vv = If(ci < grp.Rows(r).Count, grp.Rows(r)(ci), "")
                vals.Add(vv.Trim())
            Next
            Dim joined = String.Join(" | ", vals)

            Dim rowType As String = ""
            If abbrHdngIdx >= 0 AndAlso abbrHdngIdx < grp.Rows(r).Count Then
                rowType = grp.Rows(r)(abbrHdngIdx).Trim()
            End If
            ' Example: if the ABBR keys resolve to ABBR_HDNG and ABBR_CODE, GEOL_GEO2 rows with
            ' codes "CL" and "Cl" are distinct under the ordinal set and both pass. The same pair
            ' under GEOL_LEG counts as a duplicate.
            Dim seen = If(isAbbr AndAlso rowType.Equals("GEOL_GEO2", StringComparison.OrdinalIgnoreCase),
                          seenGeo2, seenStandard)

            ' The message cites the first row's line. seen is written only when a key is first
            ' met, so a third copy is also compared with that first row.
            If seen.ContainsKey(joined) Then
                Dim firstLine = grp.RowLineNumbers(seen(joined))
                Dim gotLine = grp.RowLineNumbers(r)
                Dim keyList = String.Join(", ", keyNames)
                issues.Add(IssueFactory.MakeIssue(
                "ERROR", "Key-Unique", grp.Name, gotLine,
                String.Join("+", keyNames),
                $"Duplicate key combination for {grp.Name}: ({joined}). First at line {firstLine}. Keys used: {keyList}.", joined,
                srcPath))
            Else
                seen(joined) = r
            End If
        Next
    End Sub


    ''' <summary>
    ''' The decision rests on the group alone. Placeholders are looked for in every group except
    ''' ABBR, CODE, DICT and UNIT, and never when grp is Nothing.
    ''' </summary>
    Private Shared Function ShouldCheckNullLiteral(grp As AgsGroup, heading As String) As Boolean
        If grp Is Nothing Then Return False
        Dim baseName = grp.BaseName.ToUpperInvariant()
        If baseName = "ABBR" OrElse baseName = "CODE" OrElse
            baseName = "DICT" OrElse baseName = "UNIT" Then
            Return False
        End If

        Return True
    End Function

    ' --- Unit Reference Checks ---
    ' Ensures *DICT_UNIT values in DICT match definitions in UNIT group. Use the **DICT group lookups to handle consistency in unit definitions (leaving other data rows using UNIT definitions to be checked later in RunCrossReferenceChecks), 
    Private Shared Sub CheckUnitReferencesInDataFields_NotUsed(groups As List(Of AgsGroup), unitSet As HashSet(Of String), issues As List(Of ValidationIssue), path As String)
        For Each grp In groups
            ' DICT Group
            If grp.BaseName.Equals("DICT", StringComparison.OrdinalIgnoreCase) Then
                Dim unitIdx = grp.Headings.FindIndex(Function(h) h.Equals("*DICT_UNIT", StringComparison.OrdinalIgnoreCase))
                If unitIdx >= 0 Then
                    For r = 0 To grp.Rows.Count - 1
                        Dim unitVal = grp.Rows(r)(unitIdx).Trim()
                        If unitVal <> "" AndAlso Not unitVal.Equals("<CONT>", StringComparison.OrdinalIgnoreCase) AndAlso Not unitSet.Contains(unitVal) Then
                            issues.Add(IssueFactory.MakeIssue("WARNING", "Rule 18b", grp.Name, grp.RowLineNumbers(r), "*DICT_UNIT", "Unit '" & unitVal & "' is not defined in **UNIT group using exact case.", unitVal, path))
                        End If
                    Next
                End If
            End If
        Next
    End Sub
    ' Run cross-reference checks on ABBR/CODE/DICT/UNIT
    Private Shared Sub RunCrossReferenceChecks(groups As List(Of AgsGroup), issues As List(Of ValidationIssue), path As String)
        ' Each pass only reads the groups and appends issues, so their order affects only the
        ' order of the issues. CheckDictReferences builds its own DICT lookups.
        CheckAbbrReferences(groups, issues, path)
        CheckCodeReferences(groups, issues, path)
        CheckDictReferences(groups, issues, path)
        CheckUnitReferences(groups, issues, path)
        CheckUnusedDefinitionRows(groups, issues, path)
    End Sub
    ''' <summary>
    ''' Trims, then strips one prefix, longest first: "**?", "**", "*?", "*", then a lone "?". This
    ''' lets headings, group names and cell values written with or without markers be compared, so
    ''' "*?XYZ_A", "?XYZ_A" and "XYZ_A" all give "XYZ_A". Nothing gives "".
    ''' </summary>
    Private Shared Function NormalizeAgsName(value As String) As String
        If value Is Nothing Then Return ""
        Dim s = value.Trim()

        '' For **CODE and user-defined headings, 
        '' strip leading "?" and "*"
        If s.StartsWith("**?") Then Return s.Substring(3)
        If s.StartsWith("**") Then Return s.Substring(2)
        If s.StartsWith("*?") Then Return s.Substring(2)
        If s.StartsWith("*") Then Return s.Substring(1)
        If s.StartsWith("?") Then Return s.Substring(1)
        Return s
    End Function
    ''' <summary>
    ''' Cells that carry no reference: Nothing, blank text, &lt;CONT&gt;, or any placeholder in
    ''' AllowedNullLiterals. The ABBR, CODE and unused-row checks skip them.
    ''' </summary>
    Private Shared Function IsSkippableCellValue(value As String) As Boolean
        If value Is Nothing Then Return True

        Dim s = value.Trim()
        If s = "" Then Return True
        If s.Equals("<CONT>", StringComparison.OrdinalIgnoreCase) Then Return True
        If IsAllowedNullLiteral(s) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Headings whose values must appear in *CODE_CODE. They are compared after NormalizeAgsName
    ''' and ignoring case.
    ''' </summary>
    Private Shared ReadOnly CodeControlledHeadings As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "CNMT_TYPE",
        "ICCT_TYPE"
    }

    ''' <summary>
    ''' Placeholders that count as real codes under the code-controlled headings: "NA" there is
    ''' checked against **CODE instead of being skipped or warned about as a null.
    ''' </summary>
    Private Shared ReadOnly CodeNullLiteralBypasses As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "NA"
    }

    ''' <summary>
    ''' Headings that must have *ABBR_HDNG rows in **ABBR. Any other heading is checked against ABBR
    ''' only when ABBR happens to list it.
    ''' </summary>
    Private Shared ReadOnly AbbrControlledHeadings As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "BKFL_LEG",
        "CNMT_TTYP",
        "DISC_TERM",
        "FILE_DOCT",
        "GEOL_LEG",
        "GEOL_GEOL",
        "GEOL_GEO2",
        "GEOL_GEO3",
        "GRAD_TYPE",
        "HOLE_TYPE",
        "ISPT_TYPE",
        "LEMC_LEMC",
        "MONP_TYPE",
        "PREF_TYPE",
        "PRTD_TYPE",
        "ROCK_PLTF",
        "SAMP_TYPE",
        "STCN_TYP",
        "TRIG_TYPE",
        "DETL_PATT"
    }

    ''' <summary>
    ''' Headings whose cell values name a unit. CheckUnusedUnitRows uses them to decide whether a
    ''' **UNIT row is referenced anywhere.
    ''' </summary>
    Private Shared ReadOnly UnitReferenceHeadings As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "DICT_UNIT",
        "CNMT_UNIT",
        "ICCT_UNIT"
    }

    ''' <summary>
    ''' Headings exempt from the unit-driven date and numeric checks on data values.
    ''' </summary>
    Private Shared ReadOnly TextTypeHeadings As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "CONG_INCD",
        "ISTR_DIR"
    }

    ''' <summary>
    ''' True only when the heading normalises to CNMT_TYPE or ICCT_TYPE and the trimmed value is
    ''' "NA" in any case. A blank value is never a bypass.
    ''' </summary>
    Private Shared Function IsCodeNullLiteralBypass(heading As String, value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False

        Dim headingBaseName = NormalizeAgsName(heading)
        Return CodeControlledHeadings.Contains(headingBaseName) _
            AndAlso CodeNullLiteralBypasses.Contains(value.Trim())
    End Function

    ' Ensures every heading requiring ABBR lookup has matching ABBR definitions per row
    Private Shared Sub CheckAbbrReferences(groups As List(Of AgsGroup), issues As List(Of ValidationIssue), path As String)
        ' Only the first **ABBR group is read, and nothing is checked when it lacks *ABBR_HDNG or
        ' *ABBR_CODE. abbrSets maps each normalised heading to its codes, both ignoring case, so
        ' an ABBR row "*SAMP_TYPE","U" allows "u" in any SAMP_TYPE column.
        Dim abbrGrp = groups.FirstOrDefault(Function(g) g.BaseName.Equals("ABBR", StringComparison.OrdinalIgnoreCase))
        If abbrGrp IsNot Nothing Then
            Dim hdngIdx = abbrGrp.Headings.FindIndex(Function(h) h.Equals("*ABBR_HDNG", StringComparison.OrdinalIgnoreCase))
            Dim codeIdx = abbrGrp.Headings.FindIndex(Function(h) h.Equals("*ABBR_CODE", StringComparison.OrdinalIgnoreCase))
            If hdngIdx >= 0 AndAlso codeIdx >= 0 Then
                Dim abbrSets As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
                For r = 0 To abbrGrp.Rows.Count - 1
                    Dim hdr = NormalizeAgsName(abbrGrp.Rows(r)(hdngIdx))
                    Dim code = abbrGrp.Rows(r)(codeIdx).Trim()
                    If hdr <> "" AndAlso code <> "" Then
                        If Not abbrSets.ContainsKey(hdr) Then abbrSets(hdr) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        abbrSets(hdr).Add(code)
                    End If
                Next

                ' Definition groups are not checked. For each other heading with no ABBR entry,
                ' only headings in AbbrControlledHeadings warn, once for each non-skippable cell.
                ' With an entry, every non-skippable value must be in that heading's code set.
                ' Values are compared whole, so a cell holding several codes must itself be
                ' listed.
                For Each grp In groups
                    If Not {"ABBR", "CODE", "DICT", "UNIT"}.Contains(grp.BaseName, StringComparer.OrdinalIgnoreCase) Then
                        For c = 0 To grp.Headings.Count - 1
                            Dim h = NormalizeAgsName(grp.Headings(c))
                            If Not abbrSets.ContainsKey(h) Then
                                If AbbrControlledHeadings.Contains(h) Then
                                    For r = 0 To grp.Rows.Count - 1
                                        Dim v = If(c < grp.Rows(r).Count, grp.Rows(r)(c).Trim(), "")
                                        If Not IsSkippableCellValue(v) Then
                                            issues.Add(IssueFactory.MakeIssue("WARNING", "ABBR", grp.Name, grp.RowLineNumbers(r),
                                                                              grp.Headings(c),
                                                                              "Heading '" & h & "' requires ABBR definitions but no matching *ABBR_HDNG found.",
                                                                              v, path))
                                        End If
                                    Next
                                End If
                            Else
                                For r = 0 To grp.Rows.Count - 1
                                    Dim v = If(c < grp.Rows(r).Count, grp.Rows(r)(c).Trim(), "")
                                    If Not IsSkippableCellValue(v) AndAlso Not abbrSets(h).Contains(v) Then
                                        issues.Add(IssueFactory.MakeIssue("WARNING", "ABBR", grp.Name, grp.RowLineNumbers(r),
                                                                          grp.Headings(c),
                                                                          "Value '" & v & "' is not defined in **ABBR for heading '" & h & "'.",
                                                                          v, path))
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End If
        End If
    End Sub

    ' Ensures all determinand codes exist in *CODE_CODE of CODE group
    Private Shared Sub CheckCodeReferences(groups As List(Of AgsGroup), issues As List(Of ValidationIssue), path As String)
        ' validCodes holds the trimmed *CODE_CODE values of the first **CODE group and ignores
        ' case. Every group is then scanned for CNMT_TYPE and ICCT_TYPE columns, the definition
        ' groups included.
        Dim codeGrp = groups.FirstOrDefault(Function(g) g.BaseName.Equals("CODE", StringComparison.OrdinalIgnoreCase))
        Dim validCodes = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If codeGrp IsNot Nothing Then
            Dim codeIdx = codeGrp.Headings.FindIndex(Function(h) h.Equals("*CODE_CODE", StringComparison.OrdinalIgnoreCase))
            If codeIdx >= 0 Then
                For r = 0 To codeGrp.Rows.Count - 1
                    Dim codeVal = codeGrp.Rows(r)(codeIdx).Trim()
                    If codeVal <> "" Then validCodes.Add(codeVal)
                Next
            End If
        End If
        For Each grp In groups
            For c = 0 To grp.Headings.Count - 1
                Dim h = NormalizeAgsName(grp.Headings(c))
                If CodeControlledHeadings.Contains(h) Then
                    For r = 0 To grp.Rows.Count - 1
                        Dim v = If(c < grp.Rows(r).Count, grp.Rows(r)(c).Trim(), "")
                        ' A cell is checked when it is not skippable, or when it is the "NA"
                        ' bypass. The three outcomes exclude each other: CODE is missing, CODE has
                        ' no codes, or the code is not listed. Each affected cell gets its own
                        ' error.
                        If Not IsSkippableCellValue(v) OrElse IsCodeNullLiteralBypass(h, v) Then
                            If codeGrp Is Nothing Then
                                issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 25", grp.Name, grp.RowLineNumbers(r),
                                                              grp.Headings(c),
                                                              "Heading '" & h & "' requires **CODE definitions, but **CODE group is missing.",
                                                              v, path))
                            ElseIf validCodes.Count = 0 Then
                                issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 25", grp.Name, grp.RowLineNumbers(r),
                                                              grp.Headings(c),
                                                              "**CODE group exists but no *CODE_CODE definitions were found.",
                                                              v, path))
                            ElseIf Not validCodes.Contains(v) Then
                                issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 25", grp.Name, grp.RowLineNumbers(r),
                                                              grp.Headings(c),
                                                              "Determinand code '" & v & "' is not defined in **CODE.",
                                                              v, path))
                            End If
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    ' Validates that user-defined groups/headings are defined in **DICT
    Private Shared Sub CheckDictReferences(groups As List(Of AgsGroup), issues As List(Of ValidationIssue), path As String)
        ' The definitions are built once and shared with the custom key and parent checks at the
        ' end of this method.
        Dim definitions = BuildDictDefinitions(groups)

        ValidateDictDefinitionRows(groups, issues, path)

        For Each grp In groups
            If grp.NonStandard Then
                ' For a non-standard group, NormalizeAgsName of the name equals its BaseName, e.g.
                ' "**?XYZ" gives "XYZ", which matches the normalised *DICT_GRP keys.
                Dim groupName = NormalizeAgsName(grp.Name)
                ' A group counts as defined only through a DICT row of type GROUP. HEADING rows
                ' alone do not add it to ParentByGroup.
                If Not definitions.ParentByGroup.ContainsKey(groupName) Then
                    issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 21",
                                                      grp.Name, grp.StartLine, "",
                                                      "User-defined group '" & grp.Name & "' is not defined in **DICT.",
                                                      grp.Name, path))
                End If

                If Not HasValidCustomFirstHeading(grp, definitions) Then
                    issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 6a",
                                                      grp.Name, grp.StartLine,
                                                      If(grp.Headings.Count > 0, grp.Headings(0), ""),
                                                      "First heading in a user-defined group must be *HOLE_ID, or *?HOLE_ID when **DICT defines a parent group and HOLE_ID as a KEY.",
                                                      If(grp.Headings.Count > 0, grp.Headings(0), ""),
                                                      path))
                End If
            End If

            ' Every group is scanned for "*?" headings, standard groups included. Each such
            ' heading must be a DICT HEADING row for this group's base name.
            For Each h In grp.Headings
                ' First heading in DICT is *?DICT_PGRP, but DICT is not defined in the DICT group, so skipping this check for it.
                If grp.BaseName.Equals("DICT", StringComparison.OrdinalIgnoreCase) AndAlso
                    h.Equals("*?DICT_PGRP", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                If h.StartsWith("*?", StringComparison.Ordinal) Then
                    Dim headingName = NormalizeAgsName(h)
                    If Not definitions.HasHeading(grp.BaseName, headingName) Then
                        ' Reported at the group start line, because a heading has no row of its
                        ' own.
                        issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 23",
                                                          grp.Name, grp.StartLine, h,
                                                          "User-defined heading '" & h & "' is not defined for group '" & grp.Name & "' in **DICT.",
                                                          h, path))
                    End If
                    ' Non-standard heading must start with "*?<GROUPNAME>_"
                    Dim requiredPrefix = "*?" & grp.BaseName & "_"
                    ' Example: in **?XYZ, "*?XYZ_DEPTH" has the required prefix. "*?ABC_REF" warns
                    ' only if neither the DICT parent nor any other group has a heading that
                    ' normalises to "ABC_REF".
                    If Not h.StartsWith(requiredPrefix, StringComparison.OrdinalIgnoreCase) AndAlso Not IsInheritedOrDuplicateHeading(grp, h, definitions, groups) Then
                        issues.Add(IssueFactory.MakeIssue("WARNING", "Rule 23",
                                                          grp.Name, grp.StartLine, h,
                                                          "Non-standard heading should start with " & requiredPrefix & " unless it duplicates a heading in its parent or another group.",
                                                          h, path))
                    End If
                End If

            Next
        Next

        ' Both take the same definitions and run after the heading checks, so their issues come
        ' after the heading issues.
        EnforceCustomKeyUniqueness(groups, definitions, issues, path)
        CheckCustomParentReferences(groups, definitions, issues, path)
    End Sub

    ''' <summary>
    ''' Checks each row of the first **DICT group according to its *DICT_TYPE. A required column
    ''' that is absent gives "" for every row through GetRowValue, so those rows fail the matching
    ''' required-value check instead of being skipped. Rows with a blank type are ignored, and the
    ''' whole check is skipped when there is no *DICT_TYPE column.
    ''' </summary>
    Private Shared Sub ValidateDictDefinitionRows(groups As List(Of AgsGroup), issues As List(Of ValidationIssue), path As String)
        Dim dictGroup = groups.FirstOrDefault(Function(g) g.BaseName.Equals("DICT", StringComparison.OrdinalIgnoreCase))
        If dictGroup Is Nothing Then Exit Sub

        Dim typeIdx = dictGroup.Headings.FindIndex(Function(h) h.Equals("*DICT_TYPE", StringComparison.OrdinalIgnoreCase))
        Dim groupIdx = dictGroup.Headings.FindIndex(Function(h) h.Equals("*DICT_GRP", StringComparison.OrdinalIgnoreCase))
        Dim headingIdx = dictGroup.Headings.FindIndex(Function(h) h.Equals("*DICT_HDNG", StringComparison.OrdinalIgnoreCase))
        Dim keyStatusIdx = dictGroup.Headings.FindIndex(Function(h) h.Equals("*DICT_STAT", StringComparison.OrdinalIgnoreCase))
        Dim parentGroupIdx = dictGroup.Headings.FindIndex(Function(h) h.Equals("*?DICT_PGRP", StringComparison.OrdinalIgnoreCase))

        If typeIdx < 0 Then Exit Sub

        For r = 0 To dictGroup.Rows.Count - 1
            Dim row = dictGroup.Rows(r)
            Dim rowType = GetRowValue(row, typeIdx)
            Dim groupName = GetRowValue(row, groupIdx)
            Dim headingName = GetRowValue(row, headingIdx)
            Dim keyStatus = GetRowValue(row, keyStatusIdx)
            Dim parentGroup = GetRowValue(row, parentGroupIdx)
            Dim lineNo = dictGroup.RowLineNumbers(r)

            ' A GROUP row needs both the group name and its parent group.
            If rowType.Equals("GROUP", StringComparison.OrdinalIgnoreCase) Then
                If groupName = "" OrElse parentGroup = "" Then
                    issues.Add(IssueFactory.MakeIssue("ERROR", "DICT",
                                                      dictGroup.Name, lineNo,
                                                      "*?DICT_PGRP",
                                                      "A DICT GROUP definition must include both *DICT_GRP and *?DICT_PGRP.",
                                                      If(groupName = "", parentGroup, groupName), path))
                End If
            ElseIf rowType.Equals("HEADING", StringComparison.OrdinalIgnoreCase) Then
                If groupName = "" OrElse headingName = "" Then
                    issues.Add(IssueFactory.MakeIssue("ERROR", "DICT",
                                                      dictGroup.Name, lineNo,
                                                      "*DICT_HDNG",
                                                      "A DICT HEADING definition must include *DICT_GRP and *DICT_HDNG.",
                                                      If(headingName = "", groupName, headingName), path))
                End If

                ' *DICT_STAT must be KEY or COMMON, ignoring case; a blank status fails.
                If Not keyStatus.Equals("KEY", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not keyStatus.Equals("COMMON", StringComparison.OrdinalIgnoreCase) Then
                    issues.Add(IssueFactory.MakeIssue("ERROR", "DICT",
                                                      dictGroup.Name, lineNo,
                                                      "*DICT_STAT",
                                                      "A DICT HEADING definition must have *DICT_STAT set to KEY or COMMON.",
                                                      keyStatus, path))
                End If

                ' The parent belongs on the GROUP row only, which is also the only place
                ' BuildDictDefinitions reads it from.
                If parentGroup <> "" Then
                    issues.Add(IssueFactory.MakeIssue("ERROR", "DICT",
                                                      dictGroup.Name, lineNo,
                                                      "*?DICT_PGRP",
                                                      "*?DICT_PGRP must be blank on a DICT HEADING definition; define the parent on the DICT GROUP row.",
                                                      parentGroup, path))
                End If
            ElseIf rowType <> "" Then
                issues.Add(IssueFactory.MakeIssue("ERROR", "DICT",
                                                  dictGroup.Name, lineNo,
                                                  "*DICT_TYPE",
                                                  "*DICT_TYPE must be GROUP or HEADING.",
                                                  rowType, path))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns "" for an index of -1 (column not found) or one past the row's end, otherwise the
    ''' trimmed value. Callers can therefore pass FindIndex results straight in.
    ''' </summary>
    Private Shared Function GetRowValue(row As List(Of String), index As Integer) As String
        If index < 0 OrElse index >= row.Count Then Return ""
        Return row(index).Trim()
    End Function

    ''' <summary>
    ''' True when the heading's normalised name appears among the headings of the DICT-declared
    ''' parent group (its first occurrence in the file), or among the headings of any other group
    ''' object. Only a different object counts, so a heading's own group never justifies it.
    ''' </summary>
    Private Shared Function IsInheritedOrDuplicateHeading(grp As AgsGroup,
                                                         heading As String,
                                                         definitions As DictDefinitions,
                                                         groups As List(Of AgsGroup)) As Boolean
        Dim parentGroup As String = Nothing
        Dim headingName = NormalizeAgsName(heading)

        ' Allow headings that intentionally reuse a defined heading from the parent group.
        If definitions.ParentByGroup.TryGetValue(grp.BaseName, parentGroup) Then
            Dim parentGrp = groups.FirstOrDefault(Function(g) g.BaseName.Equals(parentGroup, StringComparison.OrdinalIgnoreCase))
            If parentGrp IsNot Nothing AndAlso parentGrp.Headings.Any(
                Function(parentHeading)
                    Return NormalizeAgsName(parentHeading).Equals(headingName, StringComparison.OrdinalIgnoreCase)
                End Function) Then
                Return True
            End If
        End If

        ' Also allow the same non-standard heading to appear in any other group.
        Return groups.Any(
            Function(candidate)
                Return candidate IsNot grp AndAlso
                       candidate.Headings.Any(
                           Function(candidateHeading)
                               Return NormalizeAgsName(candidateHeading).Equals(headingName, StringComparison.OrdinalIgnoreCase)
                           End Function)
            End Function)
    End Function



    ''' <summary>
    ''' Works on non-standard groups that have DICT KEY headings. Key columns are those whose
    ''' normalised heading is a KEY for the group's base name. Rows whose key values are all blank
    ''' or &lt;CONT&gt; are skipped; the rest are joined with " | " and compared ignoring case.
    ''' Example: keys HOLE_ID and XYZ_REF with rows "BH1","A" and "bh1","a" give one Rule 6b error
    ''' on the second row.
    ''' </summary>
    Private Shared Sub EnforceCustomKeyUniqueness(groups As List(Of AgsGroup), definitions As DictDefinitions, issues As List(Of ValidationIssue), path As String)
        For Each grp In groups.Where(Function(g) g.NonStandard)
            Dim keyHeadings As HashSet(Of String) = Nothing
            If Not definitions.KeyHeadingsByGroup.TryGetValue(grp.BaseName, keyHeadings) Then Continue For
            If keyHeadings.Count = 0 Then Continue For

            Dim keyColIdx As New List(Of Integer)
            Dim keyColNames As New List(Of String)
            For c = 0 To grp.Headings.Count - 1
                If keyHeadings.Contains(NormalizeAgsName(grp.Headings(c))) Then
                    keyColIdx.Add(c)
                    keyColNames.Add(grp.Headings(c))
                End If
            Next
            If keyColIdx.Count = 0 Then Continue For

            Dim seen As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For r = 0 To grp.Rows.Count - 1
                Dim values As New List(Of String)
                For Each ci In keyColIdx
                    values.Add(GetRowValue(grp.Rows(r), ci))
                Next
                If values.All(Function(value) value = "" OrElse value.Equals("<CONT>", StringComparison.OrdinalIgnoreCase)) Then Continue For

                Dim joined = String.Join(" | ", values)
                If seen.ContainsKey(joined) Then
                    Dim firstLine = grp.RowLineNumbers(seen(joined))
                    issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 6b",
                                                      grp.Name, grp.RowLineNumbers(r),
                                                      String.Join("+", keyColNames),
                                                      "Duplicate key combination for " & grp.Name & ". First at line " & CStr(firstLine) & ".",
                                                      joined, path))
                Else
                    seen(joined) = r
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' For each non-standard group with a non-blank DICT parent: all occurrences of the parent
    ''' group are gathered and their declared keys merged, the child must carry every key as a
    ''' heading, and each child key tuple must equal a tuple from some parent row. Rows with any
    ''' blank or &lt;CONT&gt; key are ignored on both sides.
    ''' </summary>
    Private Shared Sub CheckCustomParentReferences(groups As List(Of AgsGroup), definitions As DictDefinitions, issues As List(Of ValidationIssue), path As String)
        For Each grp In groups.Where(Function(g) g.NonStandard)
            Dim parentGroup As String = Nothing
            If Not definitions.ParentByGroup.TryGetValue(grp.BaseName, parentGroup) Then Continue For
            If String.IsNullOrWhiteSpace(parentGroup) Then Continue For

            ' A parent group may appear several times in the file, and every occurrence supplies
            ' both keys and rows.
            Dim parentGroups = groups.Where(Function(g) g.BaseName.Equals(parentGroup, StringComparison.OrdinalIgnoreCase)).ToList()
            If parentGroups.Count = 0 Then
                issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 6c",
                                                  grp.Name, grp.StartLine, "",
                                                  "**DICT declares parent group **" & parentGroup & ", but that group is not present in the file.",
                                                  parentGroup, path))
                Continue For
            End If

            Dim parentKeyNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each parentGrp In parentGroups
                For Each keyName In GetDeclaredKeyNames(parentGrp, definitions)
                    parentKeyNames.Add(keyName)
                Next
            Next

            ' A parent with no declared keys gives nothing to match, so the child is not checked.
            If parentKeyNames.Count = 0 Then Continue For

            Dim childKeyColIdx As New List(Of Integer)
            Dim missingParentKey As String = Nothing
            ' One missing key is enough to report the group and skip its row checks, since no
            ' complete tuple could be built.
            For Each keyName In parentKeyNames
                Dim idx = grp.Headings.FindIndex(Function(h) NormalizeAgsName(h).Equals(keyName, StringComparison.OrdinalIgnoreCase))
                If idx < 0 Then
                    missingParentKey = keyName
                    Exit For
                End If
                childKeyColIdx.Add(idx)
            Next

            If missingParentKey IsNot Nothing Then
                issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 6c",
                                                  grp.Name, grp.StartLine, "",
                                                  "Parent key heading '*" & missingParentKey & "' from **" & parentGroup & " is missing from " & grp.Name & ".",
                                                  missingParentKey, path))
                Continue For
            End If

            Dim validParentKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Parent and child tuples are built by enumerating the same unchanged key set, so
            ' their values line up position by position. A parent occurrence that lacks any key
            ' contributes no tuples.
            For Each parentGrp In parentGroups
                Dim parentColIdx As New List(Of Integer)
                For Each keyName In parentKeyNames
                    Dim idx = parentGrp.Headings.FindIndex(Function(h) NormalizeAgsName(h).Equals(keyName, StringComparison.OrdinalIgnoreCase))
                    If idx < 0 Then
                        parentColIdx.Clear()
                        Exit For
                    End If
                    parentColIdx.Add(idx)
                Next
                If parentColIdx.Count = 0 Then Continue For

                For r = 0 To parentGrp.Rows.Count - 1
                    Dim values = parentColIdx.Select(Function(ci) GetRowValue(parentGrp.Rows(r), ci)).ToList()
                    If values.Any(Function(value) value = "" OrElse value.Equals("<CONT>", StringComparison.OrdinalIgnoreCase)) Then Continue For
                    validParentKeys.Add(String.Join(" | ", values))
                Next
            Next

            For r = 0 To grp.Rows.Count - 1
                Dim values = childKeyColIdx.Select(Function(ci) GetRowValue(grp.Rows(r), ci)).ToList()
                If values.Any(Function(value) value = "" OrElse value.Equals("<CONT>", StringComparison.OrdinalIgnoreCase)) Then Continue For

                Dim joined = String.Join(" | ", values)
                ' Example: with parent keys HOLE_ID and ABC_ID and a parent row "BH1","2", a child
                ' row "bh1","2" is accepted because case is ignored, while a child row "BH1","3"
                ' is reported.
                If Not validParentKeys.Contains(joined) Then
                    issues.Add(IssueFactory.MakeIssue("ERROR", "Rule 6c",
                                                      grp.Name, grp.RowLineNumbers(r),
                                                      grp.Headings(childKeyColIdx(0)),
                                                      "Key values do not reference a matching entry in parent group **" & parentGroup & ".",
                                                      joined, path))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Keys come from **DICT KEY rows for user-defined groups and from KeyUniqueMap for standard
    ''' ones. Either way, an empty sequence means no declared keys.
    ''' </summary>
    Private Shared Function GetDeclaredKeyNames(grp As AgsGroup, definitions As DictDefinitions) As IEnumerable(Of String)
        If grp.NonStandard Then
            Dim keyHeadings As HashSet(Of String) = Nothing
            If definitions.KeyHeadingsByGroup.TryGetValue(grp.BaseName, keyHeadings) Then
                Return keyHeadings
            End If
            Return Enumerable.Empty(Of String)()
        Else
            Dim keys As List(Of KeyUniqueMap.KeyDef) = Nothing
            If Not KeyUniqueMap.KeysByGroup.TryGetValue(grp.BaseName, keys) Then
                Return Enumerable.Empty(Of String)()
            End If
            Return keys.Select(Function(key) key.Name)
        End If
    End Function

    ' Validates *UNIT_UNIT entries and ensures unit usage in <UNITS> or **DICT/data matches defined UNIT group
    Private Shared Sub CheckUnitReferences(groups As List(Of AgsGroup), issues As List(Of ValidationIssue), path As String)
        ' Uses the first **UNIT group and its *UNIT_UNIT column, or *UNIT when that is absent;
        ' with neither, no unit checks run. unitVals is case-sensitive, so "kN" and "KN" are
        ' different units.
        Dim unitGrp = groups.FirstOrDefault(Function(g) g.BaseName.Equals("UNIT", StringComparison.OrdinalIgnoreCase))
        If unitGrp IsNot Nothing Then
            Dim unitIdx = unitGrp.Headings.FindIndex(Function(h) h.Equals("*UNIT_UNIT", StringComparison.OrdinalIgnoreCase))
            If unitIdx < 0 Then
                ' Backward compatibility: accept *UNIT if *UNIT_UNIT is not used.
                unitIdx = unitGrp.Headings.FindIndex(Function(h) h.Equals("*UNIT", StringComparison.OrdinalIgnoreCase))
            End If
            If unitIdx >= 0 Then
                Dim unitVals As New HashSet(Of String)(StringComparer.Ordinal)
                For r = 0 To unitGrp.Rows.Count - 1
                    Dim unitVal = unitGrp.Rows(r)(unitIdx).Trim()
                    If unitVal <> "" AndAlso Not unitVal.Equals("<CONT>", StringComparison.OrdinalIgnoreCase) Then
                        unitVals.Add(unitVal)
                        ' Validate date/time unit format where units look like date/time formats.
                        If LooksLikeDateUnit(unitVal) AndAlso Not IsRecognizedDateUnitFormat(unitVal) Then
                            issues.Add(IssueFactory.MakeIssue("ERROR", "UNIT format",
                                            unitGrp.Name, unitGrp.RowLineNumbers(r),
                                            unitGrp.Headings(unitIdx),
                                            "Unrecognised date/time unit pattern in **UNIT group.",
                                            unitVal, path))
                        End If
                    End If
                Next
                ' Every <UNITS> entry of every group is checked, the UNIT group included. The
                ' warning is raised once per unit column at the group line, not once per row.
                For Each grp In groups
                    For u = 0 To grp.Units.Count - 1
                        Dim uv = grp.Units(u).Trim()
                        If uv <> "" AndAlso Not unitVals.Contains(uv) Then
                            ' For inline units, we don't have row numbers, so use group start line
                            issues.Add(IssueFactory.MakeIssue("WARNING", "Rule 18b",
                                                              grp.Name, grp.StartLine,
                                                              If(u < grp.Headings.Count, grp.Headings(u), ""),
                                                              "Unit '" & uv & "' used in <UNITS> but not defined in **UNIT group using exact case.",
                                                              uv, path))
                        End If
                    Next
                Next
                ' Next come cell values that name units: DICT_UNIT, CNMT_UNIT and ICCT_UNIT
                ' columns in any group, with each non-blank, non-<CONT> cell checked
                ' case-sensitively.
                For Each grp In groups
                    For c = 0 To grp.Headings.Count - 1
                        Dim h = NormalizeAgsName(grp.Headings(c))
                        If h.Equals("DICT_UNIT", StringComparison.OrdinalIgnoreCase) OrElse
                           h.Equals("CNMT_UNIT", StringComparison.OrdinalIgnoreCase) OrElse
                           h.Equals("ICCT_UNIT", StringComparison.OrdinalIgnoreCase) Then
                            For r = 0 To grp.Rows.Count - 1
                                Dim uv = If(c < grp.Rows(r).Count, grp.Rows(r)(c).Trim(), "")
                                If uv <> "" AndAlso Not uv.Equals("<CONT>", StringComparison.OrdinalIgnoreCase) AndAlso Not unitVals.Contains(uv) Then
                                    issues.Add(IssueFactory.MakeIssue("WARNING", "Rule 18b",
                                                                      grp.Name, grp.RowLineNumbers(r),
                                                                      grp.Headings(c),
                                                                      "Unit '" & uv & "' is not defined in **UNIT group using exact case.",
                                                                      uv, path))
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        End If
    End Sub

    ' Reports definition rows that are not referenced by any row in any other group.
    Private Shared Sub CheckUnusedDefinitionRows(groups As List(Of AgsGroup), issues As List(Of ValidationIssue), path As String)
        ' All four passes add INFO issues only. Each runs on its own and does nothing when its
        ' definition group or key column is missing.
        CheckUnusedAbbrRows(groups, issues, path)
        CheckUnusedCodeRows(groups, issues, path)
        CheckUnusedDictRows(groups, issues, path)
        CheckUnusedUnitRows(groups, issues, path)
    End Sub

    ''' <summary>
    ''' Collects every "heading|value" pair from all non-definition groups, whether or not the
    ''' heading is ABBR-controlled, ignoring case. It then reports each ABBR row whose normalised
    ''' heading and code pair was never seen. Example: the row "*SAMP_TYPE","U" is used once any
    ''' SAMP_TYPE cell holds "U" or "u".
    ''' </summary>
    Private Shared Sub CheckUnusedAbbrRows(groups As List(Of AgsGroup), issues As List(Of ValidationIssue), path As String)
        Dim abbrGrp = groups.FirstOrDefault(Function(g) g.BaseName.Equals("ABBR", StringComparison.OrdinalIgnoreCase))
        If abbrGrp Is Nothing Then Exit Sub

        Dim hdngIdx = abbrGrp.Headings.FindIndex(Function(h) h.Equals("*ABBR_HDNG", StringComparison.OrdinalIgnoreCase))
        Dim codeIdx = abbrGrp.Headings.FindIndex(Function(h) h.Equals("*ABBR_CODE", StringComparison.OrdinalIgnoreCase))
        If hdngIdx < 0 OrElse codeIdx < 0 Then Exit Sub

        Dim usedValues As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each grp In groups
            If {"ABBR", "CODE", "DICT", "UNIT"}.Contains(grp.BaseName, StringComparer.OrdinalIgnoreCase) Then Continue For
            For c = 0 To grp.Headings.Count - 1
                Dim h = NormalizeAgsName(grp.Headings(c))
                For r = 0 To grp.Rows.Count - 1
                    Dim v = If(c < grp.Rows(r).Count, grp.Rows(r)(c).Trim(), "")
                    If Not IsSkippableCellValue(v) Then usedValues.Add(h & "|" & v)
                Next
            Next
        Next

        For r = 0 To abbrGrp.Rows.Count - 1
            Dim h = NormalizeAgsName(abbrGrp.Rows(r)(hdngIdx))
            Dim code = abbrGrp.Rows(r)(codeIdx).Trim()
            If h <> "" AndAlso code <> "" AndAlso Not usedValues.Contains(h & "|" & code) Then
                issues.Add(IssueFactory.MakeIssue("INFO", "ABBR", abbrGrp.Name, abbrGrp.RowLineNumbers(r), "*ABBR_CODE",
                                                  "ABBR definition is not used by any data row: " & h & " = " & code & ".",
                                                  code, path))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Codes count as used only from CNMT_TYPE and ICCT_TYPE cells, under the same skip and "NA"
    ''' bypass rules as CheckCodeReferences; comparison ignores case.
    ''' </summary>
    Private Shared Sub CheckUnusedCodeRows(groups As List(Of AgsGroup), issues As List(Of ValidationIssue), path As String)
        Dim codeGrp = groups.FirstOrDefault(Function(g) g.BaseName.Equals("CODE", StringComparison.OrdinalIgnoreCase))
        If codeGrp Is Nothing Then Exit Sub

        Dim codeIdx = codeGrp.Headings.FindIndex(Function(h) h.Equals("*CODE_CODE", StringComparison.OrdinalIgnoreCase))
        If codeIdx < 0 Then Exit Sub

        Dim usedValues As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each grp In groups
            For c = 0 To grp.Headings.Count - 1
                Dim h = NormalizeAgsName(grp.Headings(c))
                If CodeControlledHeadings.Contains(h) Then
                    For r = 0 To grp.Rows.Count - 1
                        Dim v = If(c < grp.Rows(r).Count, grp.Rows(r)(c).Trim(), "")
                        If Not IsSkippableCellValue(v) OrElse IsCodeNullLiteralBypass(h, v) Then usedValues.Add(v)
                    Next
                End If
            Next
        Next

        For r = 0 To codeGrp.Rows.Count - 1
            Dim code = codeGrp.Rows(r)(codeIdx).Trim()
            If code <> "" AndAlso Not usedValues.Contains(code) Then
                issues.Add(IssueFactory.MakeIssue("INFO", "CODE", codeGrp.Name, codeGrp.RowLineNumbers(r), "*CODE_CODE",
                                                  "CODE definition is not used by any CNMT_TYPE / ICCT_TYPE data row.",
                                                  code, path))
            End If
        Next
    End Sub

    ''' <summary>
    ''' A GROUP row is used when a non-standard group with that normalised name exists. A HEADING
    ''' row is used when some group with that base name has the matching "*?" heading, compared as
    ''' "group|heading" ignoring case. Example: a HEADING row for XYZ_DEPTH in XYZ is used by
    ''' "*?XYZ_DEPTH" in **?XYZ. The DICT group's own "*?DICT_PGRP" heading also counts.
    ''' </summary>
    Private Shared Sub CheckUnusedDictRows(groups As List(Of AgsGroup), issues As List(Of ValidationIssue), path As String)
        Dim dictGrp = groups.FirstOrDefault(Function(g) g.BaseName.Equals("DICT", StringComparison.OrdinalIgnoreCase))
        If dictGrp Is Nothing Then Exit Sub

        Dim typeIdx = dictGrp.Headings.FindIndex(Function(h) h.Equals("*DICT_TYPE", StringComparison.OrdinalIgnoreCase))
        Dim groupIdx = dictGrp.Headings.FindIndex(Function(h) h.Equals("*DICT_GRP", StringComparison.OrdinalIgnoreCase))
        Dim headingIdx = dictGrp.Headings.FindIndex(Function(h) h.Equals("*DICT_HDNG", StringComparison.OrdinalIgnoreCase))
        If typeIdx < 0 Then Exit Sub

        Dim usedGroups As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim usedHeadings As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each grp In groups
            If grp.NonStandard Then usedGroups.Add(NormalizeAgsName(grp.Name))
            For Each h In grp.Headings
                If h.StartsWith("*?", StringComparison.Ordinal) Then usedHeadings.Add(grp.BaseName & "|" & NormalizeAgsName(h))
            Next
        Next

        For r = 0 To dictGrp.Rows.Count - 1
            Dim rowType = If(typeIdx < dictGrp.Rows(r).Count, dictGrp.Rows(r)(typeIdx).Trim(), "")
            If rowType.Equals("GROUP", StringComparison.OrdinalIgnoreCase) Then
                Dim groupName = If(groupIdx >= 0 AndAlso groupIdx < dictGrp.Rows(r).Count, NormalizeAgsName(dictGrp.Rows(r)(groupIdx)), "")
                If groupName <> "" AndAlso Not usedGroups.Contains(groupName) Then
                    issues.Add(IssueFactory.MakeIssue("INFO", "DICT", dictGrp.Name, dictGrp.RowLineNumbers(r), "*DICT_GRP",
                                                      "DICT GROUP definition is not used by any user-defined group.",
                                                      groupName, path))
                End If
            ElseIf rowType.Equals("HEADING", StringComparison.OrdinalIgnoreCase) Then
                Dim groupName = If(groupIdx >= 0 AndAlso groupIdx < dictGrp.Rows(r).Count, NormalizeAgsName(dictGrp.Rows(r)(groupIdx)), "")
                Dim headingName = If(headingIdx >= 0 AndAlso headingIdx < dictGrp.Rows(r).Count, NormalizeAgsName(dictGrp.Rows(r)(headingIdx)), "")
                If headingName <> "" AndAlso Not usedHeadings.Contains(groupName & "|" & headingName) Then
                    issues.Add(IssueFactory.MakeIssue("INFO", "DICT", dictGrp.Name, dictGrp.RowLineNumbers(r), "*DICT_HDNG",
                                                      "DICT HEADING definition is not used by any user-defined heading.",
                                                      headingName, path))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' A unit is used when it appears with exact case in any group's aligned &lt;UNITS&gt; list or
    ''' in a UnitReferenceHeadings cell. Every **UNIT row whose value is never used gets an INFO
    ''' issue.
    ''' </summary>
    Private Shared Sub CheckUnusedUnitRows(groups As List(Of AgsGroup), issues As List(Of ValidationIssue), path As String)
        Dim unitGrp = groups.FirstOrDefault(Function(g) g.BaseName.Equals("UNIT", StringComparison.OrdinalIgnoreCase))
        If unitGrp Is Nothing Then Exit Sub

        Dim unitIdx = unitGrp.Headings.FindIndex(Function(h) h.Equals("*UNIT_UNIT", StringComparison.OrdinalIgnoreCase))
        If unitIdx < 0 Then
            unitIdx = unitGrp.Headings.FindIndex(Function(h) h.Equals("*UNIT", StringComparison.OrdinalIgnoreCase))
        End If
        If unitIdx < 0 Then Exit Sub

        Dim usedUnits As New HashSet(Of String)(StringComparer.Ordinal)
        For Each grp In groups
            For Each unitVal In grp.Units
                ' A Nothing entry is treated as an empty unit and not recorded.
                Dim u = If(unitVal, "").Trim()
                If u <> "" Then usedUnits.Add(u)
            Next
        Next

        For Each grp In groups
            For c = 0 To grp.Headings.Count - 1
                Dim h = NormalizeAgsName(grp.Headings(c))
                If UnitReferenceHeadings.Contains(h) Then
                    For r = 0 To grp.Rows.Count - 1
                        Dim u = If(c < grp.Rows(r).Count, grp.Rows(r)(c).Trim(), "")
                        If u <> "" AndAlso Not u.Equals("<CONT>", StringComparison.OrdinalIgnoreCase) Then usedUnits.Add(u)
                    Next
                End If
            Next
        Next

        For r = 0 To unitGrp.Rows.Count - 1
            Dim unitVal = unitGrp.Rows(r)(unitIdx).Trim()
            If unitVal <> "" AndAlso Not usedUnits.Contains(unitVal) Then
                issues.Add(IssueFactory.MakeIssue("INFO", "UNIT", unitGrp.Name, unitGrp.RowLineNumbers(r), unitGrp.Headings(unitIdx),
                                                  "UNIT definition is not used by any <UNITS>, DICT_UNIT, CNMT_UNIT, or ICCT_UNIT reference.",
                                                  unitVal, path))
            End If
        Next
    End Sub
    ' After all groups are read, ensure every Rule 1 issue carries the group
    ' in which it was encountered (the latest group with StartLine <= LineNumber).
    Private Shared Sub AttachGroupFieldToRule1Issues(groups As List(Of AgsGroup),
                                                  issues As List(Of ValidationIssue))
        For Each issItem In issues
            If String.Equals(issItem.RuleRef, "Rule 1", StringComparison.OrdinalIgnoreCase) _
                AndAlso issItem.LineNumber > 0 Then
                Dim grp = groups.Where(Function(g) g.StartLine <= issItem.LineNumber) _
                                 .OrderByDescending(Function(g) g.StartLine) _
                                 .FirstOrDefault()
                If grp IsNot Nothing Then
                    issItem.GroupName = grp.Name
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Lookups built from **DICT by BuildDictDefinitions: the parent of each group, all defined
    ''' headings of each group, and their KEY subset. All names are normalised and compared ignoring
    ''' case.
    ''' </summary>
    Private NotInheritable Class DictDefinitions
        ''' <summary>
        ''' A value of "" means a GROUP row with no parent. The presence of the key alone marks the
        ''' group as defined.
        ''' </summary>
        Public ReadOnly ParentByGroup As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly HeadingsByGroup As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly KeyHeadingsByGroup As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Creates a group's sets on first use. A KEY heading goes into both sets, so HasHeading is
        ''' true for every key heading.
        ''' </summary>
        Public Sub AddHeading(groupName As String, headingName As String, isKey As Boolean)
            If Not HeadingsByGroup.ContainsKey(groupName) Then
                HeadingsByGroup(groupName) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            End If
            HeadingsByGroup(groupName).Add(headingName)

            If isKey Then
                If Not KeyHeadingsByGroup.ContainsKey(groupName) Then
                    KeyHeadingsByGroup(groupName) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                End If
                KeyHeadingsByGroup(groupName).Add(headingName)
            End If
        End Sub

        Public Function HasHeading(groupName As String, headingName As String) As Boolean
            Dim headings As HashSet(Of String) = Nothing
            Return HeadingsByGroup.TryGetValue(groupName, headings) AndAlso headings.Contains(headingName)
        End Function

        Public Function HasKeyHeading(groupName As String, headingName As String) As Boolean
            Dim headings As HashSet(Of String) = Nothing
            Return KeyHeadingsByGroup.TryGetValue(groupName, headings) AndAlso headings.Contains(headingName)
        End Function
    End Class

    ''' <summary>
    ''' Reads only the first **DICT group and returns empty lookups when that group, its *DICT_TYPE
    ''' column or its *DICT_GRP column is missing. Rows with a blank group are skipped, and a later
    ''' GROUP row for the same group replaces the earlier parent. Example: a GROUP row with
    ''' *DICT_GRP "**?XYZ" and *?DICT_PGRP "HOLE" maps XYZ to HOLE.
    ''' </summary>
    Private Shared Function BuildDictDefinitions(groups As List(Of AgsGroup)) As DictDefinitions
        Dim definitions As New DictDefinitions()

        Dim dictGrp = groups.FirstOrDefault(Function(g) g.BaseName.Equals("DICT", StringComparison.OrdinalIgnoreCase))
        If dictGrp Is Nothing Then Return definitions

        Dim typeIdx = dictGrp.Headings.FindIndex(Function(h) h.Equals("*DICT_TYPE", StringComparison.OrdinalIgnoreCase))
        Dim groupIdx = dictGrp.Headings.FindIndex(Function(h) h.Equals("*DICT_GRP", StringComparison.OrdinalIgnoreCase))
        Dim headingIdx = dictGrp.Headings.FindIndex(Function(h) h.Equals("*DICT_HDNG", StringComparison.OrdinalIgnoreCase))
        Dim keyStatusIdx = dictGrp.Headings.FindIndex(Function(h) h.Equals("*DICT_STAT", StringComparison.OrdinalIgnoreCase))
        Dim parentGroupIdx = dictGrp.Headings.FindIndex(Function(h) h.Equals("*?DICT_PGRP", StringComparison.OrdinalIgnoreCase))

        If typeIdx < 0 OrElse groupIdx < 0 Then Return definitions

        For r = 0 To dictGrp.Rows.Count - 1
            Dim rowType = If(typeIdx < dictGrp.Rows(r).Count, dictGrp.Rows(r)(typeIdx).Trim(), "")
            Dim groupName = If(groupIdx < dictGrp.Rows(r).Count, NormalizeAgsName(dictGrp.Rows(r)(groupIdx)), "")
            If groupName = "" Then Continue For

            If rowType.Equals("GROUP", StringComparison.OrdinalIgnoreCase) Then
                Dim parentGroup = If(parentGroupIdx >= 0 AndAlso parentGroupIdx < dictGrp.Rows(r).Count, NormalizeAgsName(dictGrp.Rows(r)(parentGroupIdx)), "")
                definitions.ParentByGroup(groupName) = parentGroup
            ElseIf rowType.Equals("HEADING", StringComparison.OrdinalIgnoreCase) Then
                Dim headingName = If(headingIdx >= 0 AndAlso headingIdx < dictGrp.Rows(r).Count, NormalizeAgsName(dictGrp.Rows(r)(headingIdx)), "")
                Dim keyStatus = If(keyStatusIdx >= 0 AndAlso keyStatusIdx < dictGrp.Rows(r).Count, dictGrp.Rows(r)(keyStatusIdx).Trim(), "")
                If headingName <> "" Then
                    definitions.AddHeading(groupName, headingName, keyStatus.Equals("KEY", StringComparison.OrdinalIgnoreCase))
                End If
            End If
        Next

        Return definitions
    End Function

    ''' <summary>
    ''' A group with no headings passes, since Rule 4 already covers it. "*HOLE_ID" always passes.
    ''' "*?HOLE_ID" passes only when DICT gives the group a non-blank parent and lists HOLE_ID among
    ''' its KEY headings, and anything else fails.
    ''' </summary>
    Private Shared Function HasValidCustomFirstHeading(grp As AgsGroup,
                                                       definitions As DictDefinitions) As Boolean
        If grp.Headings.Count = 0 Then Return True

        Dim firstHeading = grp.Headings(0)
        If firstHeading.Equals("*HOLE_ID", StringComparison.OrdinalIgnoreCase) Then Return True

        Dim parentGroup As String = Nothing
        Return firstHeading.Equals("*?HOLE_ID", StringComparison.OrdinalIgnoreCase) AndAlso
               definitions.ParentByGroup.TryGetValue(grp.BaseName, parentGroup) AndAlso
               Not String.IsNullOrWhiteSpace(parentGroup) AndAlso
               definitions.HasKeyHeading(grp.BaseName, "HOLE_ID")
    End Function

    ''' <summary>
    ''' Looks only at the ends and the total quote count, not at each field. Blank text passes.
    ''' Otherwise the line must start with a quote, end with a quote (or a comma when
    ''' allowTrailingComma is set), and hold an even number of quotes. Example: "A","B" has four
    ''' quotes and passes, "A",B fails at the end, and "A","B", passes only for heading and units
    ''' lines.
    ''' </summary>
    Private Shared Function IsQuotedCsvLine(raw As String, Optional allowTrailingComma As Boolean = True) As Boolean
        If String.IsNullOrWhiteSpace(raw) Then Return True
        Dim s = raw.Trim()
        If Not s.StartsWith("""", StringComparison.Ordinal) Then Return False
        Dim t = s.TrimEnd()
        If Not t.EndsWith("""", StringComparison.Ordinal) Then
            If Not allowTrailingComma OrElse Not t.EndsWith(",", StringComparison.Ordinal) Then Return False
        End If
        ' Quick sanity: even number of quotes (escaped quotes come in pairs)
        Dim quotes = s.Count(Function(ch) ch = """"c)
        Return (quotes Mod 2) = 0
    End Function

    ''' <summary>
    ''' True only when there are no commas and at least two semicolons, as in "A";"B";"C". The
    ''' two-value line "A";"B" has a single semicolon and is not flagged, and any comma clears the
    ''' flag.
    ''' </summary>
    Private Shared Function LooksLikeWrongDelimiter(raw As String) As Boolean
        If String.IsNullOrEmpty(raw) Then Return False
        Dim commas = raw.Count(Function(ch) ch = ","c)
        Dim semis = raw.Count(Function(ch) ch = ";"c)
        Return commas = 0 AndAlso semis >= 2
    End Function

    ''' <summary>
    ''' Trims before the lookup, so " NA " is a placeholder; Nothing never is.
    ''' </summary>
    Private Shared Function IsAllowedNullLiteral(v As String) As Boolean
        If v Is Nothing Then Return False
        Return AllowedNullLiterals.Contains(v.Trim())
    End Function

    ''' <summary>
    ''' Placeholder texts treated as null markers. They are matched after trimming and ignoring
    ''' case, so "null" and "n/a" count.
    ''' </summary>
    Private Shared ReadOnly AllowedNullLiterals As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From
    {
        "NULL", "<NULL>", "N/A", "NA", "<NA>", "NIL", "NONE", "-"
    }

    ' Decide if a unit is "numeric"
    Private Shared Function IsNumericUnit(unit As String) As Boolean
        If String.IsNullOrWhiteSpace(unit) Then Return False
        Dim u = unit.Trim().ToLowerInvariant()

        ' Exclusions
        If IsDateUnit(u) Then Return False
        ' The unit has already been lower-cased, so "Text" and "<ID>" are excluded. Example: "m",
        ' "kPa" and "%" count as numeric, while "Text", "<id>" and "n/a" do not.
        If {"text", "<text>", "string", "<string>", "str", "<str>",
        "code", "<code>", "id", "<id>", "-", "n/a", "na"}.Contains(u) Then
            Return False
        End If

        ' Treat everything else as numeric
        Return True
    End Function

    ''' <summary>
    ''' Removes only empty strings at the end; empty values between other values stay so that
    ''' positions are kept. Example: "*A", "", "*B", "" becomes "*A", "", "*B".
    ''' </summary>
    Friend Shared Sub TrimTrailingEmpty(items As List(Of String))
        While items.Count > 0 AndAlso items(items.Count - 1) = ""
            items.RemoveAt(items.Count - 1)
        End While
    End Sub

End Class
