' Turns per-file validation summaries and a flat list of issues into a report, either as plain
' text returned as a string or as a PDF written to disk through MigraDoc and PDFsharp. Both
' builders follow the same path: a header and disclaimer, then for each summary a metadata block
' read by reflection, its issues matched by source path, severity counts and an optional capped
' issue table, then overall totals. The include flags only replace counts with '-' and do not
' filter the issue rows. MaxIssuesPerFile is module-wide state read by both builders, so it must
' be set before either is called.
Option Strict On
Option Explicit On
Imports System.Text
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering

Module ReportBuilder
    ''' <summary>
    ''' Cap on issue rows written per file; zero or less, including the default -1, writes every
    ''' issue. Example: with 5 and 12 matching issues, rows 1 to 5 are written under a 'First 5
    ''' issue(s):' heading.
    ''' </summary>
    Public Property MaxIssuesPerFile As Integer = -1

    ''' <summary>
    ''' Builds the whole plain-text report as one string; each file section ends with an
    ''' 80-character '=' rule, and the totals block closes the report.
    ''' </summary>
    Public Function BuildTextReport(title As String,
                                    summaries As List(Of AgsFileSummary),
                                    allIssues As List(Of ValidationIssue),
                                    includeErrors As Boolean,
                                    includeWarnings As Boolean,
                                    includeInfos As Boolean) As String

        Dim sb = New StringBuilder()

        ' Title & header
        sb.AppendLine(title)
        ' The underline is exactly as long as the title, e.g. a 12-character title gets 12 '='
        ' signs.
        sb.AppendLine(New String("="c, title.Length))
        sb.AppendLine()
        sb.AppendLine("Checked by: AGS Rules Checker (Ixritra Technical Support, Singapore)")
        ' Uses the local clock at the moment the report is built.
        sb.AppendLine("Checked on: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        sb.AppendLine()
        sb.AppendLine("DISCLAIMER")
        sb.AppendLine(New String("-"c, 10))
        sb.AppendLine("This checker attempts to validate AGS 3.1, AGS 4.1.1 and AGS 4.2 files against key format rules.")
        sb.AppendLine("It is provided 'as is', without warranties of any kind (express or implied),")
        sb.AppendLine("including but not limited to fitness for a particular purpose or non-infringement.")
        sb.AppendLine("Use of the software and the generated report is at your own risk. The authors and")
        sb.AppendLine("Ixritra Technical Support (Singapore) shall not be liable for any claim, damages,")
        sb.AppendLine("or other liability, whether in an action of contract, tort or otherwise, arising")
        sb.AppendLine("from, out of or in connection with the software, the report, or the use or other")
        sb.AppendLine("dealings in the software.")
        sb.AppendLine()

        ' Per-file sections
        For Each s In summaries

            ' Summary fields are read through GetStr and GetInt, which try each listed property
            ' name in turn, so whichever of these names the summary type exposes is used; a value
            ' that is never found becomes an empty string or 0.
            Dim path = GetStr(s, "FilePath", "Path")
            Dim fmt = GetStr(s, "FormatName", "Format")
            Dim ver = GetStr(s, "AgsVersion", "AGSVersion", "Version")
            Dim pid = GetStr(s, "ProjId", "ProjectID", "ProjectId")
            Dim pnm = GetStr(s, "ProjName", "ProjectName")
            Dim bh = GetInt(s, "BoreholeCount", "Boreholes", "BHCount", "NumBoreholes")
            Dim lines = GetInt(s, "TotalLines", "Lines")
            Dim groups = GetInt(s, "TotalGroups", "Groups")

            ' An issue belongs to a file when its SourcePath equals the summary path, ignoring
            ' case; an issue whose path matches no summary appears in no file section but still
            ' counts in the overall totals.
            Dim fileIssues = allIssues.Where(Function(x) String.Equals(x.SourcePath, path, StringComparison.OrdinalIgnoreCase)).ToList()

            ' This match is exact apart from case, so a severity with surrounding spaces is not
            ' counted on the file line, while CountBySeverity, used for the totals, trims first.
            Dim errs = fileIssues.Where(Function(x) String.Equals(x.Severity, "ERROR", StringComparison.OrdinalIgnoreCase)).Count()
            Dim warns = fileIssues.Where(Function(x) String.Equals(x.Severity, "WARNING", StringComparison.OrdinalIgnoreCase)).Count()
            Dim infos = fileIssues.Where(Function(x) String.Equals(x.Severity, "INFO", StringComparison.OrdinalIgnoreCase)).Count()

            ' Enforce include flags for per-file lines too
            Dim fileErrs = If(includeErrors, errs.ToString(), "-")
            Dim fileWarns = If(includeWarnings, warns.ToString(), "-")
            Dim fileInfos = If(includeInfos, infos.ToString(), "-")

            sb.AppendLine("FILE")
            sb.AppendLine("---")
            sb.AppendLine("Path:            " & Nz(path))
            ' Blank or whitespace-only text prints as '(n/a)'; the numeric fields print 0 when no
            ' property supplied a value.
            sb.AppendLine("Format:          " & If(String.IsNullOrWhiteSpace(fmt), "(n/a)", fmt))
            sb.AppendLine("AGS Version:     " & If(String.IsNullOrWhiteSpace(ver), "(n/a)", ver))
            sb.AppendLine("Project ID:      " & If(String.IsNullOrWhiteSpace(pid), "(n/a)", pid))
            sb.AppendLine("Project Name:    " & If(String.IsNullOrWhiteSpace(pnm), "(n/a)", pnm))
            sb.AppendLine("Boreholes:       " & bh.ToString())
            sb.AppendLine("Total lines:     " & lines.ToString())
            sb.AppendLine("Total groups:    " & groups.ToString())
            sb.AppendLine("Errors:          " & fileErrs)
            sb.AppendLine("Warnings:        " & fileWarns)
            sb.AppendLine("Infos:           " & fileInfos)
            sb.AppendLine()

            ' Issue table (only when issues exist)
            If fileIssues.Count > 0 Then
                '  Cap the number of issues written (if MaxIssuesPerFile > 0)
                Dim countToWrite As Integer = If(MaxIssuesPerFile > 0, Math.Min(MaxIssuesPerFile, fileIssues.Count), fileIssues.Count)

                ' The heading shows the count actually written, e.g. a cap of 5 with only 3 issues
                ' gives 'First 3 issue(s):'.
                If MaxIssuesPerFile > 0 Then
                    sb.AppendLine($"First {countToWrite} issue(s):")
                Else
                    sb.AppendLine("Issue(s):")
                End If

                ' The header names eight columns, and each row fills the same eight. Values are
                ' joined by ' | ' without padding, so the columns do not line up vertically.
                sb.AppendLine("No | Severity | Rule  | Group | Line | Field | Message | Value")

                sb.AppendLine(New String("-"c, 100))
                ' Rows are numbered from 1 in the order the issues appear in allIssues; they are
                ' not sorted by severity or line.
                For i As Integer = 0 To countToWrite - 1
                    Dim it = fileIssues(i)
                    sb.AppendLine($"{i + 1} | {it.Severity} | {it.RuleRef} | {it.GroupName} | {it.LineNumber} | {Nz(it.FieldName)} | {Nz(it.Message)} | {Nz(it.CellValue)}")

                Next
                sb.AppendLine()
            End If

            ' This separator closes each file section, whether or not it had issues.
            sb.AppendLine(New String("="c, 80))
            sb.AppendLine()
        Next

        ' Overall totals with include flags
        Dim totalFiles = summaries.Count
        ' Totals cover every issue passed in, not only those matched to a summary; an excluded
        ' level shows '-'.
        Dim totalErrs = If(includeErrors, CountBySeverity(allIssues, "ERROR").ToString(), "-")
        Dim totalWarns = If(includeWarnings, CountBySeverity(allIssues, "WARNING").ToString(), "-")
        Dim totalInfos = If(includeInfos, CountBySeverity(allIssues, "INFO").ToString(), "-")

        sb.AppendLine("OVERALL TOTALS")
        sb.AppendLine("--------------")
        sb.AppendLine("Files:    " & totalFiles.ToString())
        sb.AppendLine("Errors:   " & totalErrs)
        sb.AppendLine("Warnings: " & totalWarns)
        sb.AppendLine("Infos:    " & totalInfos)
        sb.AppendLine()
        sb.AppendLine("Note: '-' means this result level was excluded from the report.")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds the same report as a MigraDoc document and renders it to a PDF at outputPath. Its
    ''' issue table has seven columns and leaves out the cell value shown in the text report.
    ''' </summary>
    Public Sub SavePdfReport(outputPath As String,
                             reportTitle As String,
                             summaries As List(Of AgsFileSummary),
                             allIssues As List(Of ValidationIssue),
                             includeErrors As Boolean,
                             includeWarnings As Boolean,
                             includeInfos As Boolean)

        ' Create a MigraDoc document
        Dim doc As New Document()
        doc.Info.Title = reportTitle
        doc.Info.Author = "AGS Rules Checker (Ixritra Technical Support, Singapore)"

        ' Basic styles
        Dim style = doc.Styles("Normal")
        ' Segoe UI is only a requested name; the face that is actually used depends on the font
        ' resolver set before rendering.
        style.Font.Name = "Segoe UI"
        style.Font.Size = 9

        ' The custom styles inherit from Normal, so they change only size, weight and spacing and
        ' keep the Normal font family.
        Dim styleTitle = doc.Styles.AddStyle("Title", "Normal")
        styleTitle.Font.Size = 14
        styleTitle.Font.Bold = True

        Dim styleH1 = doc.Styles.AddStyle("H1", "Normal")
        styleH1.Font.Size = 11
        styleH1.Font.Bold = True
        styleH1.ParagraphFormat.SpaceBefore = "6pt"
        styleH1.ParagraphFormat.SpaceAfter = "3pt"

        Dim styleSmall = doc.Styles.AddStyle("Small", "Normal")
        styleSmall.Font.Size = 8

        ' Page margins
        Dim sec = doc.AddSection()
        sec.PageSetup.TopMargin = "2.0cm"
        sec.PageSetup.BottomMargin = "2.0cm"
        sec.PageSetup.LeftMargin = "2.0cm"
        sec.PageSetup.RightMargin = "2.0cm"

        ' Title & header
        sec.AddParagraph(reportTitle, "Title").Format.SpaceAfter = "6mm"
        Dim header = "Checked by: AGS Rules Checker (Ixritra Technical Support, Singapore)" & Environment.NewLine &
                     $"Checked on: {DateTime.Now:yyyy-MM-dd HH:mm:ss}"
        sec.AddParagraph(header, "Small")
        sec.AddParagraph().AddLineBreak()

        ' Disclaimer
        Dim tblDisc = sec.AddTable()
        ' The disclaimer is a one-cell table so that it can carry a light border and a shaded
        ' background as a box.
        tblDisc.Borders.Width = 0.25
        tblDisc.Borders.Color = Colors.LightGray
        tblDisc.LeftPadding = "3mm" : tblDisc.RightPadding = "3mm"
        tblDisc.TopPadding = "2mm" : tblDisc.BottomPadding = "2mm"
        tblDisc.AddColumn("16.6cm")

        Dim rowDisc = tblDisc.AddRow()
        Dim cellDisc = rowDisc.Cells(0)
        cellDisc.Shading.Color = Colors.AliceBlue
        cellDisc.Borders.Color = Colors.LightGray
        cellDisc.Borders.Width = 0.25

        Dim pDiscTitle = cellDisc.AddParagraph("DISCLAIMER")
        pDiscTitle.Format.Font.Bold = True
        pDiscTitle.Format.SpaceAfter = "2mm"

        cellDisc.AddParagraph("This checker attempts to validate AGS 3.1, AGS 4.1.1 and AGS 4.2 files against key format rules.")
        cellDisc.AddParagraph("It is provided 'as is', without warranties of any kind (express or implied), including but not limited to fitness for a particular purpose or non-infringement.")
        cellDisc.AddParagraph("Use of the software and the generated report is at your own risk. The authors and Ixritra Technical Support (Singapore) shall not be liable for any claim, damages, or other liability, whether in an action of contract, tort or otherwise, arising from, out of or in connection with the software, the report, or the use or other dealings in the software).")
        sec.AddParagraph().Format.SpaceAfter = "3mm"

        ' Per-file blocks
        For Each s In summaries
            Dim path = GetStr(s, "FilePath", "Path")
            Dim fmt = GetStr(s, "FormatName", "Format")
            Dim ver = GetStr(s, "AgsVersion", "AGSVersion", "Version")
            Dim pid = GetStr(s, "ProjId", "ProjectID", "ProjectId")
            Dim pnm = GetStr(s, "ProjName", "ProjectName")
            Dim bh = GetInt(s, "BoreholeCount", "Boreholes", "BHCount", "NumBoreholes")
            Dim lines = GetInt(s, "TotalLines", "Lines")
            Dim groups = GetInt(s, "TotalGroups", "Groups")

            ' Uses the same path matching as the text report, but the counts go through
            ' CountBySeverity, which trims each severity before comparing.
            Dim fileIssues = allIssues.Where(Function(x) String.Equals(x.SourcePath, path, StringComparison.OrdinalIgnoreCase)).ToList()
            Dim errs = CountBySeverity(fileIssues, "ERROR")
            Dim warns = CountBySeverity(fileIssues, "WARNING")
            Dim infos = CountBySeverity(fileIssues, "INFO")

            ' Per-file line items respect include flags
            Dim fileErrs = If(includeErrors, errs.ToString(), "-")
            Dim fileWarns = If(includeWarnings, warns.ToString(), "-")
            Dim fileInfos = If(includeInfos, infos.ToString(), "-")

            ' FILE heading
            sec.AddParagraph("FILE", "H1")

            ' Compact key/value table
            Dim kv = sec.AddTable()
            kv.Borders.Width = 0.25
            kv.TopPadding = "1pt"
            kv.BottomPadding = "1pt"
            kv.AddColumn("3.2cm")
            kv.AddColumn("13.3cm")
            kv.Format.Font.Size = 8

            AddKvRow(kv, "Path", Nz(path))
            AddKvRow(kv, "Format", If(String.IsNullOrWhiteSpace(fmt), "(n/a)", fmt))
            AddKvRow(kv, "AGS Version", If(String.IsNullOrWhiteSpace(ver), "(n/a)", ver))
            AddKvRow(kv, "Project ID", If(String.IsNullOrWhiteSpace(pid), "(n/a)", pid))
            AddKvRow(kv, "Project Name", If(String.IsNullOrWhiteSpace(pnm), "(n/a)", pnm))
            AddKvRow(kv, "Boreholes", bh.ToString())
            AddKvRow(kv, "Total lines", lines.ToString())
            AddKvRow(kv, "Total groups", groups.ToString())
            AddKvRow(kv, "Errors", fileErrs)
            AddKvRow(kv, "Warnings", fileWarns)
            AddKvRow(kv, "Infos", fileInfos)

            sec.AddParagraph().Format.SpaceAfter = "1mm"
            ' Issues table (only when issues exist)
            If fileIssues.Count > 0 Then
                '  Just cap the table size when exporting PDFs
                Dim maxRowsToWrite As Integer = If(MaxIssuesPerFile > 0, Math.Min(MaxIssuesPerFile, fileIssues.Count), fileIssues.Count)
                ' As in the text report, the heading names the count written, e.g. a cap of 10
                ' with 4 issues gives 'First 4 issue(s):'.
                Dim tableHeader As String = If(MaxIssuesPerFile > 0, $"First {maxRowsToWrite} issue(s):", "Issue(s):")
                sec.AddParagraph(tableHeader, "H1")

                Dim t = sec.AddTable()
                t.Borders.Width = 0.25
                t.TopPadding = "1pt"
                t.BottomPadding = "1pt"
                ' The seven widths sum to 17.2cm (0.9+1.8+2.0+2.2+1.2+3.0+6.1), wider than the
                ' 16.5cm key/value tables.
                t.AddColumn("0.9cm")
                t.AddColumn("1.8cm")
                t.AddColumn("2.0cm")
                t.AddColumn("2.2cm")
                t.AddColumn("1.2cm")
                t.AddColumn("3.0cm")
                t.AddColumn("6.1cm")
                t.Format.Font.Size = 8

                ' The header row is added first because MigraDoc lays out rows in the order AddRow
                ' is called.
                Dim hr = t.AddRow()
                StyleHeaderCell(hr.Cells(0), "No.")
                StyleHeaderCell(hr.Cells(1), "Severity")
                StyleHeaderCell(hr.Cells(2), "Rule")
                StyleHeaderCell(hr.Cells(3), "Group")
                StyleHeaderCell(hr.Cells(4), "Line")
                StyleHeaderCell(hr.Cells(5), "Field")
                StyleHeaderCell(hr.Cells(6), "Message")

                ' Text wraps inside its cell, so long messages in the 6.1cm Message column make
                ' taller rows rather than wider ones.
                For i = 0 To maxRowsToWrite - 1
                    Dim it = fileIssues(i)
                    Dim r = t.AddRow()
                    r.Cells(0).AddParagraph((i + 1).ToString())
                    r.Cells(1).AddParagraph(Nz(it.Severity))
                    r.Cells(2).AddParagraph(Nz(it.RuleRef))
                    r.Cells(3).AddParagraph(Nz(it.GroupName))
                    r.Cells(4).AddParagraph(it.LineNumber.ToString())
                    r.Cells(5).AddParagraph(Nz(it.FieldName))
                    r.Cells(6).AddParagraph(Nz(it.Message))
                Next
            End If

            ' An empty paragraph with a line break separates one file block from the next FILE
            ' heading.
            sec.AddParagraph().AddLineBreak()
        Next

        ' Overall totals respect include flags
        Dim totalFiles = summaries.Count
        Dim totalErrs = If(includeErrors, CountBySeverity(allIssues, "ERROR").ToString(), "-")
        Dim totalWarns = If(includeWarnings, CountBySeverity(allIssues, "WARNING").ToString(), "-")
        Dim totalInfos = If(includeInfos, CountBySeverity(allIssues, "INFO").ToString(), "-")

        sec.AddParagraph("OVERALL TOTALS", "H1")
        Dim tt = sec.AddTable()
        tt.Borders.Width = 0.25
        tt.AddColumn("3.2cm")
        tt.AddColumn("13.3cm")
        tt.Format.Font.Size = 8

        AddKvRow(tt, "Files", totalFiles.ToString())
        AddKvRow(tt, "Errors", totalErrs)
        AddKvRow(tt, "Warnings", totalWarns)
        AddKvRow(tt, "Infos", totalInfos)

        '  Centered footer with page numbers
        Dim footer As Paragraph = sec.Footers.Primary.AddParagraph()
        footer.Format.Alignment = ParagraphAlignment.Center
        footer.Format.Font.Size = 8
        footer.AddText("Page ")
        footer.AddPageField()
        footer.AddText(" of ")
        footer.AddNumPagesField()

        ' Render and save
        ' Without a font resolver no font is found outside Windows. It can be set only once,
        ' before the first render.
        If PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then PdfSharp.Fonts.GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
        ' Rendering lays out the whole document as a PDF in memory; Save then writes it to
        ' outputPath.
        Dim renderer = New PdfDocumentRenderer() With {.Document = doc}
        renderer.RenderDocument()
        renderer.PdfDocument.Save(outputPath)

    End Sub

    ''' <summary>
    ''' Maps Nothing to an empty string for interpolation and MigraDoc paragraphs; any other string
    ''' passes through unchanged.
    ''' </summary>
    Private Function Nz(s As String) As String
        Return If(s Is Nothing, "", s)
    End Function

    ''' <summary>
    ''' Returns the first listed public instance property, matched ignoring case, whose value
    ''' converts to non-blank text. Names that don't exist, or that hold Nothing or blank text, are
    ''' skipped, and an empty string is returned if none qualifies. Example: if FilePath is blank
    ''' and Path holds text, the Path value is returned.
    ''' </summary>
    Private Function GetStr(s As AgsFileSummary, ParamArray names As String()) As String
        Dim t = s.GetType()
        For Each nm In names
            Dim p = t.GetProperty(nm, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.IgnoreCase)
            If p IsNot Nothing Then
                Dim v = p.GetValue(s, Nothing)
                If v IsNot Nothing Then
                    Dim str = Convert.ToString(v)
                    If Not String.IsNullOrWhiteSpace(str) Then Return str
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same lookup as GetStr but for whole numbers: an Integer value is returned as it is,
    ''' any other value is parsed from its text, and names that are missing, Nothing or unparsable
    ''' fall through to the next. With no match the result is 0, so a Double 12.5 yields 0 unless a
    ''' later name succeeds.
    ''' </summary>
    Private Function GetInt(s As AgsFileSummary, ParamArray names As String()) As Integer
        Dim t = s.GetType()
        For Each nm In names
            Dim p = t.GetProperty(nm, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.IgnoreCase)
            If p IsNot Nothing Then
                Dim v = p.GetValue(s, Nothing)
                If v Is Nothing Then Continue For
                If TypeOf v Is Integer Then Return CInt(v)
                Dim i As Integer
                If Integer.TryParse(Convert.ToString(v), i) Then Return i
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Appends a two-cell row holding a bold key with a trailing colon and a plain value; the table
    ''' must already have at least two columns.
    ''' </summary>
    Private Sub AddKvRow(tbl As MigraDoc.DocumentObjectModel.Tables.Table, keyName As String, valueText As String)
        Dim row = tbl.AddRow()
        row.Cells(0).AddParagraph(keyName & ":")
        row.Cells(0).Format.Font.Bold = True
        row.Cells(1).AddParagraph(valueText)
    End Sub

    ''' <summary>
    ''' Fills one header cell with grey shading, a darker border and bold, left-aligned text.
    ''' </summary>
    Private Sub StyleHeaderCell(c As MigraDoc.DocumentObjectModel.Tables.Cell, text As String)
        c.Shading.Color = Colors.LightGray
        c.Borders.Color = Colors.Gray
        c.AddParagraph(text)
        c.Format.Font.Bold = True
        c.Format.Alignment = ParagraphAlignment.Left
    End Sub

    ''' <summary>
    ''' Counts issues whose severity, trimmed and with Nothing treated as empty, equals the trimmed
    ''' target ignoring case, e.g. ' error ' counts toward 'ERROR'.
    ''' </summary>
    Private Function CountBySeverity(issues As IEnumerable(Of ValidationIssue), severity As String) As Integer
        Dim target = severity.Trim()
        Return issues.Count(Function(x) String.Equals(If(x.Severity, "").Trim(), target, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Trims a severity and maps Nothing to an empty string.
    ''' </summary>
    Private Function NormalizeSeverity(s As String) As String
        Return If(s, "").Trim()
    End Function

End Module
