''' <summary>
''' The window's jobs, through FormMain's own handlers and the per-file step of Run Checks.
''' </summary>
Public Class FormMainTests
    ''' <summary>
    ''' Mode 0 lets the file's content choose the checker. The cases below pair mode 1 with AGS 3.1,
    ''' mode 2 with AGS 4.1.1 and mode 3 with AGS 4.2.
    ''' </summary>
    Private Const Automatic As Integer = 0

    ''' <summary>
    ''' ValidateFile is private, so it is reached through reflection and its result cast back to the
    ''' issue list.
    ''' </summary>
    Private Shared Function ValidateFile(form As FormMain, path As String, mode As Integer) As List(Of ValidationIssue)
        Return DirectCast(CallPrivate(form, "ValidateFile", path, mode), List(Of ValidationIssue))
    End Function

    <Fact>
    Public Sub AddedFilesAreCountedByDetectedFormat()
        Using form As New FormMain()
            ' The fourth file is plain text, so detection counts it as Unknown.
            For Each f In {DataFile("ags3_1_clean.ags"), DataFile("ags4_1_1_clean.ags"), DataFile("ags4_2_clean.ags"), WriteTemp("notes.ags", "plain text" & vbCrLf)}
                form.lstFiles.Items.Add(f)
            Next
            CallPrivate(form, "ShowDetectedFormatStatus")
            Assert.Equal("Files ready. Detected AGS 3.1: 1, AGS 4.1.1: 1, AGS 4.2: 1, Unknown: 1.", form.lblStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub RunChecksOnAgs31FilesListsEachFaultAtItsLine()
        Using form As New FormMain()
            Assert.DoesNotContain(ValidateFile(form, DataFile("ags3_1_clean.ags"), Automatic), Function(i) i.Severity = "ERROR")
            Dim issues = ValidateFile(form, DataFile("ags3_1_faults.ags"), Automatic)
            Assert.All(issues, Sub(i) Assert.Equal("AGS 3.1", i.FormatName))
            Dim found = issues.Select(Function(i) i.RuleRef & "@" & i.LineNumber).ToList()
            Assert.Equal({"Key-Unique@10", "Rule 12@16", "Rule 18b@0", "Rule 6b@10", "Rule 6c@17"}, found.OrderBy(Function(s) s, StringComparer.Ordinal))
        End Using
    End Sub

    <Theory>
    <InlineData("ags4_1_1_clean.ags", "AGS 4.1.1")>
    <InlineData("ags4_2_clean.ags", "AGS 4.2")>
    Public Sub RunChecksOnAgs4FilesUsesTheDeclaredVersion(name As String, formatName As String)
        Using form As New FormMain()
            Assert.DoesNotContain(ValidateFile(form, DataFile(name), Automatic), Function(i) i.Severity = "ERROR")
            ' Only the BH9 parent fault is introduced. Exactly one issue must result, and its
            ' format name comes from the version the file declares.
            Dim issues = ValidateFile(form, FaultyCopy(name, """BH2"",""0.00""", """BH9"",""0.00"""), Automatic)
            Dim issue = Assert.Single(issues)
            Assert.Equal({formatName, "Rule 10c", "49"}, {issue.FormatName, issue.RuleRef, issue.LineNumber.ToString()})
        End Using
    End Sub

    <Fact>
    Public Sub ANewRunWithdrawsTheEarlierResultsFromExportAndReportUntilItEnds()
        Using form As New FormMain()
            ' Reading Handle creates the window, so the run's worker has a window to wait for and
            ' to report to.
            Dim handle = form.Handle
            form.lstFiles.Items.Add(DataFile("ags3_1_faults.ags"))
            ' A second run checks that results offered after the first run are withdrawn again.
            For run = 1 To 2
                ' The run's worker waits for the window before it ends, so the run is still
                ' checking when its handler returns.
                CallPrivate(form, "btnRun_Click", Nothing, EventArgs.Empty)
                ' This is read as soon as the handler returns, while the run is still checking.
                Dim resultsOfferedDuringRun = PrivateField(Of Boolean)(form, "hasRunChecks")
                ' DialogShownBy returns the title of the dialog that appears while the action
                ' runs. Here the action pumps messages until btnRun is enabled again or 10 seconds
                ' pass.
                Dim title = DialogShownBy(Sub()
                                              Dim waited = Stopwatch.StartNew()
                                              While Not form.btnRun.Enabled AndAlso waited.Elapsed.TotalSeconds < 10
                                                  Application.DoEvents()
                                              End While
                                          End Sub)
                Assert.Equal("AGS Checking Summary", title)
                Assert.False(resultsOfferedDuringRun)
                ' Results are offered again only after the run has ended.
                Assert.True(PrivateField(Of Boolean)(form, "hasRunChecks"))
            Next
        End Using
    End Sub

    <Theory>
    <InlineData("ags4_1_1_clean.ags", 1, "AGS 3.1", "AGS 4 row descriptors but AGS 3.1 was selected")>
    <InlineData("ags4_2_clean.ags", 2, "AGS 4.1.1", "declares AGS 4.2 but AGS 4.1.1 was selected")>
    <InlineData("ags3_1_clean.ags", 3, "AGS 4.2", "does not have the AGS 4 GROUP, HEADING, UNIT and TYPE row structure")>
    <InlineData("", 0, "Unknown", "could not be identified")>
    Public Sub AFormatThatDoesNotFitRejectsTheFileWithOneFormatError(name As String, mode As Integer, formatName As String, message As String)
        Using form As New FormMain()
            ' An empty name stands for a temporary plain-text file that no format matches.
            Dim file = If(name = "", WriteTemp("notes.ags", "plain text" & vbCrLf), DataFile(name))
            ' A file that does not fit the chosen format gets a single Format error instead of
            ' rule findings.
            Dim issue = Assert.Single(ValidateFile(form, file, mode))
            Assert.Equal({"ERROR", "Format", formatName}, {issue.Severity, issue.RuleRef, issue.FormatName})
            Assert.Contains(message, issue.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ChangingTheFormatClearsEarlierResults()
        Using form As New FormMain()
            Dim handle = form.Handle
            ' A grid row and a stored finding stand in for the results of an earlier run.
            form.grid.Rows.Add("AGS 3.1", "ERROR")
            PrivateField(Of List(Of ValidationIssue))(form, "allIssues").Add(New ValidationIssue())
            ' Changing the selection must empty both the grid and allIssues.
            form.cboFormat.SelectedIndex = 2
            Assert.Equal(0, form.grid.Rows.Count)
            Assert.Empty(PrivateField(Of List(Of ValidationIssue))(form, "allIssues"))
        End Using
    End Sub

    <Fact>
    Public Sub ExportLevelsMenuSetsTheSummaryAndWhichFindingsAreExported()
        Using form As New FormMain()
            ' Clicking the Warning menu item removes WARNING from the export levels. The summary
            ' text then lists only Error and Info, and the export filter drops the WARNING
            ' finding.
            form.mnuWarning.PerformClick()
            Assert.Equal("Error, Info", form.cboExportLevel.Items(0))
            PrivateField(Of List(Of ValidationIssue))(form, "allIssues").AddRange({
                New ValidationIssue With {.Severity = "ERROR"},
                New ValidationIssue With {.Severity = "WARNING"},
                New ValidationIssue With {.Severity = "INFO"}})
            Dim selected = DirectCast(CallPrivate(form, "GetSelectedExportIssues"), List(Of ValidationIssue))
            Assert.Equal({"ERROR", "INFO"}, selected.Select(Function(i) i.Severity))
        End Using
    End Sub

    <Fact>
    Public Sub ExportCsvWritesTheFindingsOrSaysTheFileCouldNotBeSaved()
        Using form As New FormMain()
            form.lstFiles.Items.Add(DataFile("ags3_1_faults.ags"))
            PrivateField(Of List(Of ValidationIssue))(form, "allIssues").Add(New ValidationIssue With {.Severity = "ERROR", .RuleRef = "Rule 12", .LineNumber = 16})
            ' Setting hasRunChecks by reflection lets Export proceed without a real run.
            GetType(FormMain).GetField("hasRunChecks", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, True)
            ' A folder named like a CSV file cannot be written as one.
            Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")).FullName
            ' The first target is writable, and the second is the folder itself, so saving there
            ' fails. Both cases show a dialog titled Export CSV.
            For Each target In {Path.Combine(folder, "found.csv"), folder}
                Assert.Equal("Export CSV", DialogShownBy(Sub() CallPrivate(form, "btnExport_Click", Nothing, EventArgs.Empty), target))
            Next
            ' The empty field between the rule and the line number is the finding's unset group
            ' name.
            Assert.Contains("""ERROR"",""Rule 12"","""",""16""", File.ReadAllText(Path.Combine(folder, "found.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub CsvFieldsAreQuotedWithInnerQuotesDoubled()
        ' CsvSafe wraps the value in quotes and doubles each inner quote. Nothing becomes an empty
        ' quoted field.
        Assert.Equal("""a """"b"""",c""", CallPrivate(Nothing, "CsvSafe", "a ""b"",c"))
        Assert.Equal("""""", CallPrivate(Nothing, "CsvSafe", New Object() {Nothing}))
    End Sub

    <Fact>
    Public Sub ReportSummariesFollowEachFilesFormat()
        ' AnalyzeForReport is shared, so it is invoked with no form instance.
        Dim ags31 = DirectCast(CallPrivate(Nothing, "AnalyzeForReport", DataFile("ags3_1_clean.ags")), AgsFileSummary)
        Assert.Equal({"AGS 3.1", "3.1", "P031", "Harbour Road"}, {ags31.FormatName, ags31.AgsVersion, ags31.ProjId, ags31.ProjName})
        Assert.Equal({2, 27, 5}, {ags31.Boreholes, ags31.TotalLines, ags31.TotalGroups})
        Dim ags4 = DirectCast(CallPrivate(Nothing, "AnalyzeForReport", DataFile("ags4_2_clean.ags")), AgsFileSummary)
        Assert.Equal({"AGS 4.2", "4.2", "P001", "Harbour Road"}, {ags4.FormatName, ags4.AgsVersion, ags4.ProjId, ags4.ProjName})
        ' For an AGS 4 file, Boreholes holds the location count, and the line and group counts
        ' match Ags4Validator.Analyze on the same data.
        Assert.Equal({2, 49, 7}, {ags4.Boreholes, ags4.TotalLines, ags4.TotalGroups})
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheListAndTheGrid()
        Using form As New FormMain()
            form.lstFiles.Items.Add(DataFile("ags3_1_clean.ags"))
            form.grid.Rows.Add("AGS 3.1", "ERROR")
            CallPrivate(form, "btnClear_Click", Nothing, EventArgs.Empty)
            Assert.Equal({0, 0}, {form.lstFiles.Items.Count, form.grid.Rows.Count})
            Assert.Equal("Cleared.", form.lblStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub OpenFileFolderHandsTheSelectedFileToExplorer()
        ' A script named explorer.exe is put first on PATH, so the folder handler launches it
        ' instead. The script records the arguments it receives.
        Dim explorer = FakeProgram("explorer.exe")
        Dim oldPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Path.GetDirectoryName(explorer) & Path.PathSeparator & oldPath)
        Try
            Using form As New FormMain()
                form.lstFiles.Items.Add(DataFile("ags3_1_clean.ags"))
                form.lstFiles.SelectedIndex = 0
                CallPrivate(form, "btnOpenFolder_Click", Nothing, EventArgs.Empty)
            End Using
            ' The handler passes /select, followed by the selected file's path.
            Assert.Equal("/select," & DataFile("ags3_1_clean.ags"), ArgumentsOf(explorer))
            Using form As New FormMain()
                ' With no file selected, the handler shows a message box titled AGS Checker and
                ' starts nothing.
                Assert.Equal("AGS Checker", DialogShownBy(Sub() CallPrivate(form, "btnOpenFolder_Click", Nothing, EventArgs.Empty)))
            End Using
        Finally
            ' PATH is restored even when an assertion fails, so later tests use the real search
            ' path.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
    End Sub

    <Fact>
    Public Sub DoubleClickingALineCellSaysNotepadPlusPlusIsMissingHere()
        Using form As New FormMain()
            ' This finding is the one shown in grid row 0, the row whose line cell is
            ' double-clicked.
            PrivateField(Of List(Of ValidationIssue))(form, "displayedIssues").Add(New ValidationIssue With {.SourcePath = DataFile("ags3_1_faults.ags"), .LineNumber = 17})
            Dim title = DialogShownBy(Sub() CallPrivate(form, "grid_CellDoubleClick", form.grid, New DataGridViewCellEventArgs(form.colLine.Index, 0)))
            ' Where the line editor is not installed, the double-click shows this dialog instead
            ' of opening the file.
            Assert.Equal("Notepad++ Required for Line Navigation", title)
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersionAndItsFeedbackLinkDoesNotFail()
        Using about As New FormAbout()
            ' The label reads the running executable, the test host here; when the program runs it
            ' is the program, whose file version this checks.
            Assert.Matches("^Version: \d+\.\d+\.\d+$", about.lblVersion.Text)
            ' The about label reads the test host's version, so the program's own file version is
            ' checked here from its assembly.
            Assert.Equal("2.1.0.0", FileVersionInfo.GetVersionInfo(GetType(FormMain).Assembly.Location).FileVersion)
            Assert.Contains("Version 2.1.0", about.txtDisclaimer.Text)
            ' OnLinkClicked is protected and is invoked through reflection, and the click must not
            ' throw.
            about.lnkEmail.GetType().GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(about.lnkEmail, {New LinkLabelLinkClickedEventArgs(about.lnkEmail.Links(0))})
        End Using
    End Sub

    <Fact>
    Public Sub DeveloperLinkShowsTheSupportAddressAndItsClickDoesNotFail()
        Using form As New FormMain()
            ' The Load handler sets the developer label's tooltip, so it must run before the
            ' tooltip is checked.
            CallPrivate(form, "FormMain_Load", form, EventArgs.Empty)
            Assert.Equal("support@helpdesk.example", form.lblDeveloper.ToolTipText)
            CallPrivate(form, "lblDeveloper_Click", form.lblDeveloper, EventArgs.Empty)
        End Using
    End Sub

    ''' <summary>
    ''' An executable script in a new folder that writes its arguments to "&lt;itself&gt;.args".
    ''' </summary>
    Private Shared Function FakeProgram(name As String) As String
        ' The script writes all its arguments to a file named after itself, and chmod makes it
        ' executable.
        Dim script = WriteTemp(name, "#!/bin/sh" & vbLf & "printf '%s' ""$*"" > ""$0.args""" & vbLf)
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
        Return script
    End Function

    Private Shared Function ArgumentsOf(program As String) As String
        Dim argsFile = program & ".args"
        ' The script runs as its own process, so the test waits up to 10 seconds for its output
        ' file to appear.
        Dim waited = Stopwatch.StartNew()
        While Not File.Exists(argsFile) AndAlso waited.Elapsed.TotalSeconds < 10
            Threading.Thread.Sleep(100)
        End While
        ' The extra pause gives the script time to finish writing after the file first appears.
        Threading.Thread.Sleep(100)
        Return File.ReadAllText(argsFile)
    End Function
End Class
