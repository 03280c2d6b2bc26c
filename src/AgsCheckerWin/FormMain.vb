' Main window of a checker for AGS data files. The user builds a file list, runs validation in the
' background, browses the findings in a grid, and saves them as CSV or as a text report with an
' optional PDF. Each file is detected first: files with the AGS 4 row structure go to
' Ags4Validator, and the others go to AgsValidator as AGS 3.1, with both results turned into
' ValidationIssue records. allIssues holds every finding of the last run, displayedIssues holds
' the sorted copy shown in the grid, and hasRunChecks gates export and report. Adding files,
' changing the format mode or starting a run clears the results, so the required order is add
' files, run checks, then export or report.
Imports AgsChecker.Ags4
Imports System.IO
Imports System.Threading

Public Class FormMain
    Inherits Form

    ''' <summary>
    ''' These values are indices of cboFormat's items. ValidateFile branches on the index captured
    ''' when a run starts, so the items must stay in this order.
    ''' </summary>
    Private Const FormatModeAutomatic As Integer = 0
    Private Const FormatModeAgs31 As Integer = 1
    Private Const FormatModeAgs411 As Integer = 2
    Private Const FormatModeAgs42 As Integer = 3

    ''' <summary>
    ''' Filled by the background run under SyncLock, in file order. Export and report filter this
    ''' list, so their output follows run order rather than the grid's sorted order.
    ''' </summary>
    Private ReadOnly allIssues As New List(Of ValidationIssue)()
    ''' <summary>
    ''' The sorted copy of allIssues that fills the grid. Row i of the grid is displayedIssues(i),
    ''' and grid_CellDoubleClick depends on that match.
    ''' </summary>
    Private ReadOnly displayedIssues As New List(Of ValidationIssue)()
    ''' <summary>
    ''' Export and report refuse to run until this is True. Anything that changes the file list or
    ''' the format mode, or starts a run, sets it back to False.
    ''' </summary>
    Private hasRunChecks As Boolean = False
    ''' <summary>
    ''' Holds the timer of the latest temporary status message, so a newer message can cancel an
    ''' older pending reset.
    ''' </summary>
    Private statusResetCts As CancellationTokenSource = Nothing
    Private defaultStatusText As String = "Ready"

    ''' <summary>
    ''' Setting SelectedIndex here runs before the window handle exists, so
    ''' cboFormat_SelectedIndexChanged returns early and nothing is cleared. UpdateExportLevelText
    ''' fills the export-level caption before the form is first shown.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        grid.ShowCellToolTips = True
        cboFormat.SelectedIndex = FormatModeAutomatic
        UpdateExportLevelText()
        Me.Text = $"AGS Rules Checker v{Application.ProductVersion} - Ixritra Technical Support"
    End Sub
    ''' <summary>
    ''' Shows a coloured status message. When temporarySeconds is above zero, the default text is
    ''' restored after that delay. Severity is matched case-insensitively, and an unknown or Nothing
    ''' severity gives the normal text colour. Every failure is swallowed, so a status update never
    ''' interrupts the caller.
    ''' </summary>
    Private Sub SetStatus(message As String, Optional severity As String = "info", Optional temporarySeconds As Integer = 0)
        Try
            ' Any earlier timed reset is cancelled first; otherwise an older timer could overwrite
            ' this newer message with the default text.
            If statusResetCts IsNot Nothing Then
                Try
                    statusResetCts.Cancel()
                Catch
                End Try
                statusResetCts.Dispose()
                statusResetCts = Nothing
            End If

            Select Case severity?.ToLowerInvariant()
                Case "success"
                    lblStatus.ForeColor = Color.Green
                Case "warning"
                    lblStatus.ForeColor = Color.DarkOrange
                Case "error"
                    lblStatus.ForeColor = Color.DarkRed
                Case Else
                    lblStatus.ForeColor = SystemColors.ControlText
            End Select

            lblStatus.Text = message
            ' The tooltip adds the time of the message, so a user can tell when a static status
            ' was last set.
            ToolTip1.SetToolTip(status, message & " (" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & ")")

            If temporarySeconds > 0 Then
                statusResetCts = New CancellationTokenSource()
                Dim ct = statusResetCts.Token

                ' The delay runs on a pool thread and Invoke moves the reset back to the UI
                ' thread. Cancellation makes Task.Delay throw, and the empty Catch absorbs that.
                Task.Run(Async Function()
                             Try
                                 Await Task.Delay(TimeSpan.FromSeconds(temporarySeconds), ct)
                                 ' Catches a cancel that arrives just as the delay completes, so a
                                 ' superseded timer does not reset the label.
                                 If ct.IsCancellationRequested Then Exit Function
                                 Me.Invoke(Sub()
                                               lblStatus.ForeColor = SystemColors.ControlText
                                               lblStatus.Text = defaultStatusText
                                               ToolTip1.SetToolTip(status, defaultStatusText)
                                           End Sub)
                             Catch
                             End Try
                         End Function)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Adds the picked files to the list, skipping duplicates. Earlier results are cleared only
    ''' when at least one new path was added, because they no longer match the list.
    ''' </summary>
    Private Sub btnAdd_Click(sender As System.Object, e As System.EventArgs) Handles btnAdd.Click
        Using ofd As New OpenFileDialog() With {
            .Title = "Select AGS file(s)",
            .Filter = "AGS files (*.ags)|*.ags|All files (*.*)|*.*",
            .Multiselect = True
        }
            If ofd.ShowDialog(Me) = DialogResult.OK Then
                Dim added As Boolean = False
                For Each f In ofd.FileNames
                    ' Duplicates are found by exact string comparison of the full path, so the
                    ' same file is listed only once per spelling of its path.
                    If Not lstFiles.Items.Contains(f) Then
                        lstFiles.Items.Add(f)
                        added = True
                    End If
                Next

                If added Then
                    hasRunChecks = False
                    grid.Rows.Clear()
                    allIssues.Clear()
                    displayedIssues.Clear()
                    ' Re-detects the format of every listed file, not only the new ones, and shows
                    ' the counts in the status bar.
                    ShowDetectedFormatStatus()
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Empties the file list and every result and drops the run flag, so export and report are
    ''' blocked until the next run.
    ''' </summary>
    Private Sub btnClear_Click(sender As System.Object, e As System.EventArgs) Handles btnClear.Click
        lstFiles.Items.Clear()
        grid.Rows.Clear()
        allIssues.Clear()
        displayedIssues.Clear()
        hasRunChecks = False
        SetStatus("Cleared.", "success", 0)
    End Sub

    ''' <summary>
    ''' Writes the issues of the selected severity levels to a CSV file. The checks run in order:
    ''' files present, checks run, at least one level chosen. An empty selection can still be
    ''' exported as a header-only file if the user clicks OK.
    ''' </summary>
    Private Sub btnExport_Click(sender As System.Object, e As System.EventArgs) Handles btnExport.Click
        If lstFiles.Items.Count = 0 Then
            MessageBox.Show(Me, "Please add one or more AGS files first.", "Report", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If Not hasRunChecks Then
            MessageBox.Show(Me, "No validation results found. Please click ""Run Checks"" before generating the report.", "Run Checks required", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If Not HasSelectedExportLevel() Then
            MessageBox.Show(Me, "Please select at least one report level: Error, Warning, or Information.", "Report Level Required", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim issuesToReport As List(Of ValidationIssue) = GetSelectedExportIssues()

        If issuesToReport.Count = 0 Then
            Dim result As DialogResult = MessageBox.Show(
            Me,
            "No issues were found for the selected Export Level." & Environment.NewLine & Environment.NewLine &
            "Click OK to continue exporting the CSV file, or Cancel to exit the export process.",
            "Export CSV",
            MessageBoxButtons.OKCancel,
            MessageBoxIcon.Information)

            If result = DialogResult.Cancel Then Exit Sub
        End If

        ' This fallback name is replaced by the first listed file's name, because the count check
        ' above has already returned on an empty list.
        Dim firstFileName As String = "AGS_Report"

        If lstFiles.Items.Count > 0 Then
            firstFileName = Path.GetFileNameWithoutExtension(CStr(lstFiles.Items(0)))
        End If

        ' A yyyyMMdd_HHmmss stamp keeps repeated exports of the same file from proposing the same
        ' name.
        Dim stamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")

        Dim defaultName As String = $"{firstFileName}_AGS_Validation_{stamp}.csv"

        Using sfd As New SaveFileDialog() With {
        .Title = "Save report CSV",
        .Filter = "CSV files (*.csv)|*.csv",
        .FileName = defaultName
    }
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Try
                ' Append is False, so an existing file at the chosen path is overwritten rather
                ' than extended.
                Using writer As New StreamWriter(sfd.FileName, False, System.Text.Encoding.UTF8)
                    writer.WriteLine("Format,Severity,Rule,Group,Line,Field,Message,Value,File")

                    ' Every field goes through CsvSafe, so commas, quotes and line breaks inside
                    ' messages or cell values cannot shift the columns.
                    For Each iss In issuesToReport
                        writer.WriteLine(String.Join(",",
                        CsvSafe(iss.FormatName),
                        CsvSafe(iss.Severity),
                        CsvSafe(iss.RuleRef),
                        CsvSafe(iss.GroupName),
                        CsvSafe(iss.LineNumber.ToString()),
                        CsvSafe(iss.FieldName),
                        CsvSafe(iss.Message),
                        CsvSafe(iss.CellValue),
                        CsvSafe(iss.SourcePath)))
                    Next
                End Using
            Catch ex As Exception
                ' A file that cannot be written (open in another program, or no rights) is not saved.
                MessageBox.Show(Me, "The CSV file could not be saved." & Environment.NewLine & Environment.NewLine & "Error: " & ex.Message, "Export CSV", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            ' The status and the confirmation are reached only when the Try finished, because the
            ' Catch exits the method.
            SetStatus($"Report saved: {sfd.FileName}", "success", 0)
            MessageBox.Show(Me, "CSV report saved:" & Environment.NewLine & "  " & sfd.FileName & Environment.NewLine & Environment.NewLine & "You can now open it to review or share.", "Export CSV", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    ''' <summary>
    ''' Opens Explorer with the selected file highlighted. Nothing happens if the path no longer
    ''' exists on disk.
    ''' </summary>
    Private Sub btnOpenFolder_Click(sender As System.Object, e As System.EventArgs) Handles btnOpenFolder.Click
        If lstFiles.SelectedItem Is Nothing Then
            MessageBox.Show(Me, "Select a file in the left list first.", "AGS Checker", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim filePath As String = CStr(lstFiles.SelectedItem)
        If File.Exists(filePath) Then
            ' Explorer's /select, switch opens the containing folder and selects the file. The
            ' path is quoted so spaces in it survive.
            Dim selectInExplorer As String = "/select,""" & filePath & """"
            Process.Start("explorer.exe", selectInExplorer)
        End If
    End Sub

    Private Sub grid_CellDoubleClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grid.CellDoubleClick
        ' The header row gives -1, and the bound on displayedIssues guards against rows that have
        ' no matching issue.
        If e.RowIndex < 0 OrElse e.RowIndex >= displayedIssues.Count Then Exit Sub

        Dim iss = displayedIssues(e.RowIndex)
        TryOpenAtLine(iss.SourcePath, iss.LineNumber)
    End Sub

    ''' <summary>
    ''' Adds one grid row in the fixed column order: format, severity, rule, group, line, field,
    ''' message, value, file. It also sets the Line cell tooltip that explains the double-click
    ''' action.
    ''' </summary>
    Private Sub AddIssueRow(issue As ValidationIssue)
        Dim rowIndex As Integer = grid.Rows.Add(
        issue.FormatName,
        issue.Severity,
        issue.RuleRef,
        issue.GroupName,
        issue.LineNumber,
        issue.FieldName,
        issue.Message,
        issue.CellValue,
        issue.SourcePath)

        grid.Rows(rowIndex).Cells("colLine").ToolTipText =
        "Double-click this Line cell to open the source file at line " &
        issue.LineNumber.ToString() &
        " in Notepad++."
    End Sub

    Private Sub ToggleUi(enabled As Boolean)
        btnRun.Enabled = enabled
        btnAdd.Enabled = enabled
        btnClear.Enabled = enabled
        btnExport.Enabled = enabled
        btnOpenFolder.Enabled = enabled
        cboFormat.Enabled = enabled
    End Sub

    ''' <summary>
    ''' Tries the editor under the 64-bit and the 32-bit Program Files folders and opens the file at
    ''' the given line. If the editor is not found or launching it throws, the user is told and the
    ''' file is opened with its associated program instead.
    ''' </summary>
    Private Sub TryOpenAtLine(path As String, line As Integer)
        Try
            Dim candidates As String() = {
            IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Notepad++\notepad++.exe"),
            IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Notepad++\notepad++.exe")
        }

            ' Candidates are tried in array order, so the 64-bit Program Files copy wins when both
            ' are installed.
            Dim exe As String = candidates.FirstOrDefault(Function(candidate) IO.File.Exists(candidate))

            If Not String.IsNullOrWhiteSpace(exe) Then
                Process.Start(exe, $"-n{line} ""{path}""")
                Exit Sub
            End If
        Catch
        End Try

        MessageBox.Show(Me,
                    "Notepad++ was not found on this computer." & Environment.NewLine & Environment.NewLine &
                    "Install Notepad++ to open AGS findings directly at the reported line." & Environment.NewLine &
                    "Download it from: https://notepad-plus-plus.org/downloads/" & Environment.NewLine &
                    Environment.NewLine &
                    "The file will now open in the default text editor, but it may not jump to line " &
                    line.ToString() & ".",
                    "Notepad++ Required for Line Navigation",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)

        Try
            ' Shell-opens the path with its associated program. A failure here is ignored, because
            ' the message above has already been shown.
            Process.Start(path)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Quotes every field and doubles inner quotes. For example, He said "x" becomes "He said
    ''' ""x""", and Nothing becomes two quote marks, an empty quoted field.
    ''' </summary>
    Private Shared Function CsvSafe(s As String) As String
        If s Is Nothing Then Return """"""

        Dim escaped As String = s.Replace("""", """""")
        Return """" & escaped & """"
    End Function

    ''' <summary>
    ''' Builds a text report and optionally a PDF for the issues of the chosen levels, with a
    ''' summary per listed file. It uses the same guard sequence as export and then asks
    ''' ReportOptionsForm for the per-file issue limit.
    ''' </summary>
    Private Sub btnReport_Click(sender As System.Object, e As System.EventArgs) Handles btnReport.Click
        If lstFiles.Items.Count = 0 Then
            MessageBox.Show(Me, "Please add one or more AGS files first.", "Report", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If Not hasRunChecks Then
            MessageBox.Show(Me, "No validation results found. Please click ""Run Checks"" before generating the report.", "Run Checks required", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If Not HasSelectedExportLevel() Then
            MessageBox.Show(Me, "Please select at least one report level: Error, Warning, or Information.", "Report Level Required", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim issuesToReport As List(Of ValidationIssue) = GetSelectedExportIssues()

        If issuesToReport.Count = 0 Then
            Dim result As DialogResult = MessageBox.Show(
            Me,
            "No issues were found for the selected Export Level." & Environment.NewLine & Environment.NewLine &
            "Click OK to continue generating the report, or Cancel to exit report generation.",
            "Generate Report",
            MessageBoxButtons.OKCancel,
            MessageBoxIcon.Information)

            If result = DialogResult.Cancel Then Exit Sub
        End If

        Using optionsForm As New ReportOptionsForm()

            If optionsForm.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' MaxIssuesPerFile is shared state on ReportBuilder. It must be set before
            ' BuildTextReport and SavePdfReport are called, and it stays set for later reports.
            ReportBuilder.MaxIssuesPerFile = optionsForm.SelectedTakeCount

        End Using
        ' Each listed file is analysed again here, independent of the issues already held, to fill
        ' the per-file summary section.
        Dim files = lstFiles.Items.Cast(Of String)().ToList()
        Dim summaries As New List(Of AgsFileSummary)()

        For Each f In files
            summaries.Add(AnalyzeForReport(f))
        Next

        Dim title As String = "AGS Validation Report"
        ' The level flags are passed next to the already filtered issues, so the report can show
        ' which levels were chosen.
        Dim txt As String = ReportBuilder.BuildTextReport(title, summaries, issuesToReport, mnuError.Checked, mnuWarning.Checked, mnuInfo.Checked)

        Using sfd As New SaveFileDialog()
            sfd.Title = "Save AGS Validation Report"
            sfd.Filter = "PDF (*.pdf)|*.pdf|Text report (*.txt)|*.txt"
            Dim firstFile As String = Path.GetFileNameWithoutExtension(files(0))
            Dim stamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            sfd.FileName = firstFile & "_AGS_Validation_" & stamp & ".pdf"

            If sfd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Dim savedTxt As String = Nothing
            Dim savedPdf As String = Nothing

            Try
                ' The text report is always written beside the chosen path with a .txt extension.
                ' Choosing report.pdf gives report.txt and report.pdf; choosing report.txt writes
                ' only that file.
                Dim alsoTxt As String = Path.ChangeExtension(sfd.FileName, ".txt")
                File.WriteAllText(alsoTxt, txt, System.Text.Encoding.UTF8)
                savedTxt = alsoTxt

                ' A PDF is produced only when the chosen name ends in .pdf, compared
                ' case-insensitively.
                If sfd.FileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
                    ReportBuilder.SavePdfReport(sfd.FileName, title, summaries, issuesToReport, mnuError.Checked, mnuWarning.Checked, mnuInfo.Checked)
                    savedPdf = sfd.FileName
                    SetStatus("TXT and PDF saved.", "success", 0)
                Else
                    SetStatus("TXT saved.", "success", 0)
                End If
            Catch ex As Exception
                MessageBox.Show(Me,
        "TXT saved (if applicable)." & Environment.NewLine & Environment.NewLine &
        "PDF export requires the PdfSharp/MigraDoc package." & Environment.NewLine &
        "Install via: Tools → NuGet Package Manager → Manage NuGet Packages… → add 'PdfSharp-MigraDoc-GDI'." & Environment.NewLine &
        Environment.NewLine &
        "Error: " & ex.Message,
        "PDF export",
        MessageBoxButtons.OK,
        MessageBoxIcon.Information)
                ' If the failure happened before the text file was written, nothing was saved and
                ' the method stops. Otherwise it goes on to list the text file alone.
                If savedTxt Is Nothing Then Exit Sub
            End Try

            ' Lists only the files that were actually written, because savedPdf stays Nothing when
            ' the PDF was skipped or failed.
            Dim msg As New System.Text.StringBuilder()
            msg.AppendLine("Report generated and saved.")
            msg.AppendLine()
            If Not String.IsNullOrEmpty(savedTxt) Then
                msg.AppendLine("Text report:")
                msg.AppendLine("  " & savedTxt)
                msg.AppendLine()
            End If
            If Not String.IsNullOrEmpty(savedPdf) Then
                msg.AppendLine("PDF report:")
                msg.AppendLine("  " & savedPdf)
                msg.AppendLine()
            End If
            msg.AppendLine("Please open the file(s) above to review the results.")

            MessageBox.Show(Me, msg.ToString(), "Report Ready", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    Private Sub btnAbout_Click(sender As System.Object, e As System.EventArgs) Handles btnAbout.Click
        Using dlg As New FormAbout()
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The export-level combo box only displays a caption; the actual level choice is made in
        ' exportMenu, attached here as its context menu.
        cboExportLevel.ContextMenuStrip = exportMenu
        lblDeveloper.ToolTipText = "support@helpdesk.example"
    End Sub

    Private Sub cboFormat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFormat.SelectedIndexChanged
        ' Guards the first assignment made in the constructor, before the handle exists. After
        ' that, every mode change drops the old results, because they were checked under the
        ' previous mode.
        If Not Me.IsHandleCreated Then Exit Sub

        grid.Rows.Clear()
        allIssues.Clear()
        displayedIssues.Clear()
        hasRunChecks = False

        ' Detection is skipped for an empty list, which leaves the current status text in place.
        If lstFiles.Items.Count > 0 Then
            ShowDetectedFormatStatus()
        End If
    End Sub

    Private Sub lblDeveloper_Click(sender As Object, e As EventArgs) Handles lblDeveloper.Click
        Try
            Process.Start(New ProcessStartInfo("mailto:support@helpdesk.example") With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    Private Sub cboExportLevel_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboExportLevel.SelectedIndexChanged
        exportMenu.Show(cboExportLevel, 0, cboExportLevel.Height)
    End Sub

    ''' <summary>
    ''' Closes the native drop-down immediately and shows the level menu in its place, so the combo
    ''' box acts like a menu button.
    ''' </summary>
    Private Sub cboExportLevel_DropDown(sender As Object, e As EventArgs) Handles cboExportLevel.DropDown
        cboExportLevel.DroppedDown = False
        exportMenu.Show(cboExportLevel, 0, cboExportLevel.Height)
    End Sub

    Private Sub cboExportLevel_Click(sender As Object, e As EventArgs) Handles cboExportLevel.Click
        exportMenu.Show(cboExportLevel, 0, cboExportLevel.Height)
    End Sub

    Private Sub ExportLevelMenuItem_Click(sender As Object, e As EventArgs) Handles mnuError.Click, mnuWarning.Click, mnuInfo.Click
        UpdateExportLevelText()
    End Sub

    ''' <summary>
    ''' Writes the checked levels into the combo box's first item as its caption. For example, Error
    ''' and Info checked gives "Error, Info". The combo box must already hold at least one item.
    ''' </summary>
    Private Sub UpdateExportLevelText()
        Dim selectedLevels As New List(Of String)()

        If mnuError.Checked Then
            selectedLevels.Add("Error")
        End If

        If mnuWarning.Checked Then
            selectedLevels.Add("Warning")
        End If

        If mnuInfo.Checked Then
            selectedLevels.Add("Info")
        End If

        If selectedLevels.Count = 0 Then
            cboExportLevel.Items(0) = "No Levels Selected"
        Else
            cboExportLevel.Items(0) = String.Join(", ", selectedLevels)
        End If

        cboExportLevel.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Keeps issues whose severity matches a checked menu item, ignoring case. Any other severity
    ''' value is always left out.
    ''' </summary>
    Private Function GetSelectedExportIssues() As List(Of ValidationIssue)
        Return allIssues.Where(
        Function(x)
            If String.Equals(x.Severity, "ERROR", StringComparison.OrdinalIgnoreCase) Then
                Return mnuError.Checked
            ElseIf String.Equals(x.Severity, "WARNING", StringComparison.OrdinalIgnoreCase) Then
                Return mnuWarning.Checked
            ElseIf String.Equals(x.Severity, "INFO", StringComparison.OrdinalIgnoreCase) Then
                Return mnuInfo.Checked
            Else
                Return False
            End If
        End Function).ToList()
    End Function

    ''' <summary>
    ''' Export and report both require this to be True before they build their issue lists.
    ''' </summary>
    Private Function HasSelectedExportLevel() As Boolean
        Return mnuError.Checked OrElse mnuWarning.Checked OrElse mnuInfo.Checked
    End Function

    ''' <summary>
    ''' Returns the issues for one file under the chosen format mode. A forced mode whose format
    ''' does not match, or an unrecognised file in automatic mode, gives one Format error and stops
    ''' there. Otherwise the file is fully validated by the AGS 4 or the AGS 3.1 validator,
    ''' depending on detection.
    ''' </summary>
    Private Function ValidateFile(path As String, selectedMode As Integer) As List(Of ValidationIssue)
        Dim detection = Ags4Validator.Detect(path)

        Select Case selectedMode

            Case FormatModeAgs31
                ' In forced AGS 3.1 mode only an AGS 4 structure is rejected; any other file goes
                ' on to the AGS 3.1 validator without the IsLikelyAgs31 test.
                If detection.IsAgs4 Then
                    Return New List(Of ValidationIssue) From {
                        MakeFormatIssue(path, "AGS 3.1", "The file has AGS 4 row descriptors but AGS 3.1 was selected.")
                    }
                End If

            Case FormatModeAgs411, FormatModeAgs42
                ' A single branch serves both AGS 4 modes. The index picks the version string that
                ' the declared version is compared against.
                Dim targetVersion As String = If(selectedMode = FormatModeAgs411, "4.1.1", "4.2")
                Dim targetName As String = "AGS " & targetVersion

                If Not detection.IsAgs4 Then
                    Return New List(Of ValidationIssue) From {
                        MakeFormatIssue(path, targetName, "The file does not have the AGS 4 GROUP, HEADING, UNIT and TYPE row structure.")
                    }
                End If

                Dim supportedVersion As String = Ags4Validator.NormalizeSupportedVersion(detection.DeclaredVersion)

                ' When NormalizeSupportedVersion returns an empty string, no mismatch is reported
                ' and validation goes ahead. For example, with 4.2 selected, a file declaring
                ' 4.1.1 gets only the mismatch error.
                If supportedVersion <> "" AndAlso Not supportedVersion.Equals(targetVersion, StringComparison.OrdinalIgnoreCase) Then
                    Return New List(Of ValidationIssue) From {
                        MakeFormatIssue(path, targetName, "The file declares AGS " & supportedVersion & " but " & targetName & " was selected.")
                    }
                End If

            Case Else
                ' Automatic mode accepts either format and rejects only a file that is neither AGS
                ' 4 by detection nor AGS 3.1 by the header test.
                If Not detection.IsAgs4 AndAlso Not IsLikelyAgs31(path) Then
                    Return New List(Of ValidationIssue) From {
                        MakeFormatIssue(path, "Unknown", "The file could not be identified as AGS 3.1 or AGS 4.")
                    }
                End If

        End Select

        If detection.IsAgs4 Then
            Dim formatName As String = Ags4Validator.FormatNameForVersion(detection.DeclaredVersion)
            ' AGS 4 results come from a separate item type and are copied field by field into
            ' ValidationIssue, using a format name derived from the declared version.
            Return Ags4Validator.Validate(path).Select(Function(item) New ValidationIssue With {
            .FormatName = formatName,
            .Severity = item.Severity,
            .RuleRef = item.RuleRef,
            .GroupName = item.GroupName,
            .LineNumber = item.LineNumber,
            .FieldName = item.FieldName,
            .Message = item.Message,
            .CellValue = item.CellValue,
            .SourcePath = path
        }).ToList()
        Else
            ' AGS 3.1 results are already ValidationIssue objects, so they are tagged in place
            ' with the format name and the path.
            Dim issues As List(Of ValidationIssue) = AgsValidator.Validate(path)
            For Each issue In issues
                issue.FormatName = "AGS 3.1"
                issue.SourcePath = path
            Next
            Return issues
        End If

    End Function

    ''' <summary>
    ''' Builds the single error used for format mismatches. Its line number and group are left at
    ''' their defaults.
    ''' </summary>
    Private Shared Function MakeFormatIssue(path As String, formatName As String, message As String) As ValidationIssue
        Return New ValidationIssue With {
        .FormatName = formatName,
        .Severity = "ERROR",
        .RuleRef = "Format",
        .Message = message,
        .SourcePath = path
    }
    End Function

    ''' <summary>
    ''' Treats a file as AGS 3.1 when one of its first 20 non-blank lines starts with a quote
    ''' followed by two asterisks, ignoring leading spaces. An unreadable file counts as not AGS
    ''' 3.1.
    ''' </summary>
    Private Shared Function IsLikelyAgs31(path As String) As Boolean
        Try
            Return File.ReadLines(path, System.Text.Encoding.ASCII).
            Where(Function(line) Not String.IsNullOrWhiteSpace(line)).
            Take(20).
            Any(Function(line) line.TrimStart().StartsWith("""**", StringComparison.Ordinal))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts the listed files by detected format. An AGS 4 file whose declared version is neither
    ''' 4.1.1 nor 4.2 is counted as Unknown. Each file is read from disk on every call.
    ''' </summary>
    Private Sub ShowDetectedFormatStatus()
        Dim ags31Count As Integer = 0
        Dim ags411Count As Integer = 0
        Dim ags42Count As Integer = 0
        Dim unknownCount As Integer = 0

        For Each f As String In lstFiles.Items.Cast(Of String)()
            Dim detection = Ags4Validator.Detect(f)

            If detection.IsAgs4 Then
                Select Case Ags4Validator.NormalizeSupportedVersion(detection.DeclaredVersion)
                    Case "4.1.1"
                        ags411Count += 1
                    Case "4.2"
                        ags42Count += 1
                    Case Else
                        unknownCount += 1
                End Select
            ElseIf IsLikelyAgs31(f) Then
                ags31Count += 1
            Else
                unknownCount += 1
            End If
        Next

        SetStatus("Files ready. Detected AGS 3.1: " & ags31Count.ToString() & ", AGS 4.1.1: " & ags411Count.ToString() & ", AGS 4.2: " & ags42Count.ToString() & ", Unknown: " & unknownCount.ToString() & ".", "info", 0)
    End Sub

    ''' <summary>
    ''' Builds the per-file report summary. AGS 4 files are analysed by Ags4Validator and mapped
    ''' into AgsFileSummary; every other file goes to AgsAnalyzer and is labelled AGS 3.1.
    ''' </summary>
    Private Shared Function AnalyzeForReport(path As String) As AgsFileSummary
        If Ags4Validator.Detect(path).IsAgs4 Then
            Dim s = Ags4Validator.Analyze(path)
            Return New AgsFileSummary With {
                .FilePath = path,
                .FormatName = Ags4Validator.FormatNameForVersion(s.DeclaredVersion),
                .AgsVersion = s.DeclaredVersion,
                .ProjId = s.ProjectId,
                .ProjName = s.ProjectName,
                .Boreholes = s.LocationCount,
                .TotalLines = s.TotalLines,
                .TotalGroups = s.TotalGroups
            }
        End If

        Dim summary = AgsAnalyzer.Analyze(path)
        summary.FormatName = "AGS 3.1"
        Return summary
    End Function


    Private Async Sub btnRun1_Click(sender As Object, e As EventArgs)
        If lstFiles.Items.Count = 0 Then
            MessageBox.Show(Me, "Please add one or more AGS files.", "AGS Checker", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ToggleUi(False)
        progress.Visible = True
        progress.Value = 0
        SetStatus("Checking...")
        grid.Rows.Clear()
        allIssues.Clear()
        displayedIssues.Clear()

        Dim files As List(Of String) = lstFiles.Items.Cast(Of String)().ToList()
        Dim total As Integer = files.Count
        Dim processed As Integer = 0
        Dim selectedMode As Integer = cboFormat.SelectedIndex

        Await Task.Run(Sub()
                           For Each path In files
                               Dim issues As List(Of ValidationIssue) = ValidateFile(path, selectedMode)

                               For Each issue In issues
                                   issue.SourcePath = path
                               Next

                               SyncLock allIssues
                                   allIssues.AddRange(issues)
                               End SyncLock

                               processed += 1
                               Dim progressValue As Integer = CInt(processed * 100 / Math.Max(total, 1))
                               Invoke(Sub()
                                          progress.Value = progressValue
                                          SetStatus($"Checking... {processed}/{total}")
                                      End Sub)
                           Next
                       End Sub)

        displayedIssues.AddRange(allIssues)
        For Each issue In displayedIssues
            AddIssueRow(issue)
        Next

        For Each row As DataGridViewRow In grid.Rows
            Dim sev As String = CStr(row.Cells("colSeverity").Value)
            If String.Equals(sev, "ERROR", StringComparison.OrdinalIgnoreCase) Then
                row.DefaultCellStyle.BackColor = Color.MistyRose
            ElseIf String.Equals(sev, "WARNING", StringComparison.OrdinalIgnoreCase) Then
                row.DefaultCellStyle.BackColor = Color.LemonChiffon
            End If
        Next

        Dim errCount As Integer = allIssues.Where(Function(x) String.Equals(x.Severity, "ERROR", StringComparison.OrdinalIgnoreCase)).Count()
        Dim warnCount As Integer = allIssues.Where(Function(x) String.Equals(x.Severity, "WARNING", StringComparison.OrdinalIgnoreCase)).Count()
        Dim infoCount As Integer = allIssues.Where(Function(x) String.Equals(x.Severity, "INFO", StringComparison.OrdinalIgnoreCase)).Count()

        SetStatus($"Done. Errors: {errCount}, Warnings: {warnCount}, Infos: {infoCount}", "success")
        progress.Visible = False
        ToggleUi(True)
    End Sub

    ''' <summary>
    ''' Validates every listed file on a pool thread, then sorts, shows and counts the findings on
    ''' the UI thread. hasRunChecks is set only after the whole run and display succeed, and the
    ''' Finally re-enables the controls even when a step throws.
    ''' </summary>
    Private Async Sub btnRun_Click(sender As Object, e As EventArgs) Handles btnRun.Click
        If lstFiles.Items.Count = 0 Then
            MessageBox.Show(Me, "Please add one or more AGS files.", "AGS Checker",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ToggleUi(False)
        progress.Visible = True
        progress.Value = 0
        SetStatus("Checking...")
        grid.Rows.Clear()
        allIssues.Clear()
        ' Cleared at the start so that a failed or interrupted run leaves export and report
        ' blocked.
        hasRunChecks = False

        Dim files As List(Of String) = lstFiles.Items.Cast(Of String)().ToList()
        Dim total As Integer = files.Count
        Dim processed As Integer = 0
        ' The mode is captured on the UI thread, so the worker never touches the combo box.
        Dim selectedMode As Integer = cboFormat.SelectedIndex

        Try

            Await Task.Run(Sub()
                               For Each path In files
                                   ' Each file has its own Try, so one file that throws becomes a
                                   ' Program error issue and the remaining files are still
                                   ' checked.
                                   Try
                                       Dim issues As List(Of ValidationIssue) = ValidateFile(path, selectedMode)
                                       For Each issue In issues
                                           issue.SourcePath = path
                                       Next

                                       SyncLock allIssues
                                           allIssues.AddRange(issues)
                                       End SyncLock

                                   Catch ex As Exception
                                       SyncLock allIssues
                                           allIssues.Add(IssueFactory.MakeIssue("ERROR", "Program", "", 0, "", "Checker failed on this file but continued with other files: " & ex.Message, "", path))
                                       End SyncLock
                                   End Try

                                   processed += 1
                                   ' Math.Max avoids a division by zero. With 3 files the bar
                                   ' moves through 33, 67 and 100.
                                   Dim progressValue As Integer = CInt(processed * 100 / Math.Max(total, 1))
                                   ' Invoke blocks the worker until the UI thread has applied the
                                   ' update, so the status shows the count of files finished so
                                   ' far.
                                   Invoke(Sub()
                                              progress.Value = progressValue
                                              SetStatus($"Checking... {processed}/{total}")
                                          End Sub)
                               Next
                           End Sub)

            ' The dictionary ignores case, so "error" and "ERROR" rank the same. A severity not
            ' listed here ranks 9 and sorts last.
            Dim severityRank As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
                {"ERROR", 0},
                {"WARNING", 1},
                {"INFO", 2}
            }

            ' Issues with the Version rule come first, then errors, warnings and information. Ties
            ' are ordered by line number and then by rule name, ignoring case.
            Dim sortedIssues As List(Of ValidationIssue) = allIssues _
                .OrderBy(Function(x) If(x.RuleRef.Equals("Version", StringComparison.OrdinalIgnoreCase), -1, 0)) _
                .ThenBy(Function(x) If(severityRank.ContainsKey(x.Severity), severityRank(x.Severity), 9)) _
                .ThenBy(Function(x) x.LineNumber) _
                .ThenBy(Function(x) x.RuleRef, StringComparer.OrdinalIgnoreCase) _
                .ToList()

            displayedIssues.Clear()
            displayedIssues.AddRange(sortedIssues)

            For Each issue In displayedIssues
                AddIssueRow(issue)
            Next

            ' Rows are coloured by severity after all rows have been added; information rows keep
            ' the default background.
            For Each row As DataGridViewRow In grid.Rows
                Dim sev As String = CStr(row.Cells("colSeverity").Value)

                If String.Equals(sev, "ERROR", StringComparison.OrdinalIgnoreCase) Then
                    row.DefaultCellStyle.BackColor = Color.MistyRose
                ElseIf String.Equals(sev, "WARNING", StringComparison.OrdinalIgnoreCase) Then
                    row.DefaultCellStyle.BackColor = Color.LemonChiffon
                End If
            Next

            ' The counts come from allIssues, so they cover every file, including Program errors
            ' from files that failed.
            Dim errCount As Integer = allIssues.Where(Function(x) String.Equals(x.Severity, "ERROR", StringComparison.OrdinalIgnoreCase)).Count()
            Dim warnCount As Integer = allIssues.Where(Function(x) String.Equals(x.Severity, "WARNING", StringComparison.OrdinalIgnoreCase)).Count()
            Dim infoCount As Integer = allIssues.Where(Function(x) String.Equals(x.Severity, "INFO", StringComparison.OrdinalIgnoreCase)).Count()
            Dim totalIssues As Integer = allIssues.Count

            SetStatus($"Done. Files: {total}, Errors: {errCount}, Warnings: {warnCount}, Infos: {infoCount}", "success")
            ' Set only after the results are on screen, which unlocks Export CSV and Generate
            ' Report.
            hasRunChecks = True
            Dim summaryMessage As String = "AGS checking completed successfully." & Environment.NewLine &
                               Environment.NewLine &
                               $"Files checked: {total}" & Environment.NewLine &
                               $"Total issues found: {totalIssues}" & Environment.NewLine &
                               $"Errors: {errCount}" & Environment.NewLine &
                               $"Warnings: {warnCount}" & Environment.NewLine &
                               $"Information: {infoCount}" & Environment.NewLine &
                               Environment.NewLine &
                               "You may now click 'Generate Report' to create a PDF report," & Environment.NewLine &
                               "or click 'Export CSV' to export the checking results."

            MessageBox.Show(Me, summaryMessage, "AGS Checking Summary", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Finally
            progress.Visible = False
            ToggleUi(True)
        End Try
    End Sub

End Class
