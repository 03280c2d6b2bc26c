Imports PdfSharp.Pdf.IO

''' <summary>
''' Generate Report's TXT and PDF reports.
''' </summary>
Public Class ReportBuilderTests
    ''' <summary>
    ''' One summary for a.ags whose boreholes figure of 2 is what the text report's aligned
    ''' "Boreholes:" line must echo.
    ''' </summary>
    Private Shared ReadOnly Summaries As New List(Of AgsFileSummary) From {
        New AgsFileSummary With {.FilePath = "a.ags", .FormatName = "AGS 3.1", .AgsVersion = "3.1", .ProjId = "P1", .Boreholes = 2, .TotalLines = 20, .TotalGroups = 4}
    }
    ''' <summary>
    ''' Three issues for the same file, two errors and one INFO; with a cap of two per file, the
    ''' INFO issue "third" falls outside the table.
    ''' </summary>
    Private Shared ReadOnly Issues As New List(Of ValidationIssue) From {
        New ValidationIssue With {.SourcePath = "a.ags", .Severity = "ERROR", .RuleRef = "Rule 6b", .LineNumber = 9, .Message = "first"},
        New ValidationIssue With {.SourcePath = "a.ags", .Severity = "ERROR", .RuleRef = "Rule 6c", .LineNumber = 12, .Message = "second"},
        New ValidationIssue With {.SourcePath = "a.ags", .Severity = "INFO", .RuleRef = "UNIT", .LineNumber = 20, .Message = "third"}
    }

    <Fact>
    Public Sub TextReportShowsLeftOutLevelsAsDashAndCapsTheIssueTable()
        ' The cap is shared state, so the Finally puts it back to -1 even when an assertion fails.
        ReportBuilder.MaxIssuesPerFile = 2
        Try
            Dim text = ReportBuilder.BuildTextReport("Report", Summaries, Issues, True, False, True)
            Assert.Contains("Boreholes:       2", text)
            Assert.Contains("Errors:          2", text)
            Assert.Contains("Warnings:        -", text)
            Assert.Contains("First 2 issue(s):", text)
            Assert.Contains("2 | ERROR | Rule 6c", text)
            Assert.DoesNotContain("third", text)
            ' A second, single-spaced "Warnings:" line must also show the dash, separate from the
            ' aligned summary line.
            Assert.Contains("Warnings: -", text)
        Finally
            ReportBuilder.MaxIssuesPerFile = -1
        End Try
    End Sub

    <Fact>
    Public Sub PdfReportIsWrittenAsAPdfThatOpens()
        ' WriteTemp gives a unique path inside a fresh temporary folder.
        Dim target = WriteTemp("report.pdf", "")
        ReportBuilder.SavePdfReport(target, "Report", Summaries, Issues, True, True, True)
        ' Opening in Import mode succeeds only when PdfSharp can parse the written file.
        Using document = PdfReader.Open(target, PdfDocumentOpenMode.Import)
            Assert.True(document.PageCount >= 1)
        End Using
    End Sub
End Class
