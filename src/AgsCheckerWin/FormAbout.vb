''' <summary>
''' An About dialog for the application. The constructor builds the designer controls, then fills
''' the version label from the running executable's file version and the disclaimer text box from
''' one fixed multi-line string. It also makes the OK button the dialog's accept button. The link
''' label opens the user's default mail client through the shell, and the OK button closes the form.
''' No state is kept beyond the controls themselves, and nothing needs to be called between
''' construction and display.
''' </summary>
Friend Class FormAbout
    ''' <summary>
    ''' InitializeComponent has to stay the first statement. The later assignments to lblVersion,
    ''' txtDisclaimer and AcceptButton use controls that it creates, so moving any of them above it
    ''' would touch controls that don't exist yet.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' Display version number
        Dim version As FileVersionInfo = FileVersionInfo.GetVersionInfo(Application.ExecutablePath)
        lblVersion.Text = $"Version: {version.FileMajorPart}.{version.FileMinorPart}.{version.FileBuildPart}"

        ' Freeware disclaimers and notes
        txtDisclaimer.Text = "AGS Rules Checker - Freeware" & Environment.NewLine &
                             "-----------------------------" & Environment.NewLine &
                             "This application attempts to validate AGS 3.1, AGS 4.1.1 and AGS 4.2 files against a curated set of" & Environment.NewLine &
                             "format and consistency rules. It is distributed as freeware for the benefit of" & Environment.NewLine &
                             "the geoscience community." & Environment.NewLine & Environment.NewLine &
                             "NO WARRANTY" & Environment.NewLine &
                             "---------" & Environment.NewLine &
                             "The software is provided 'as is' without any warranty. The authors and" & Environment.NewLine &
                             "Ixritra Technical Support (Singapore) are not liable for any damages arising" & Environment.NewLine &
                             "from use of the software or generated reports. Users should verify results" & Environment.NewLine &
                             "independently before acting on them." & Environment.NewLine & Environment.NewLine &
                             "CREDITS" & Environment.NewLine &
                             "-------" & Environment.NewLine &
                             "Developed by: Ixritra Technical Support (Singapore)" & Environment.NewLine &
                             "Maintainer / Contact: feedback@rules-checker.example" & Environment.NewLine &
                             "This tool was produced to assist in AGS data quality assurance and report generation." & Environment.NewLine & Environment.NewLine &
                             "SUPPORTED FORMATS" & Environment.NewLine &
                             "-----------------" & Environment.NewLine &
                             "  • AGS 3.1 using the existing AGS 3.1 validation engine" & Environment.NewLine &
                             "  • AGS 4.1.1 and AGS 4.2 using separate versioned standard dictionaries" & Environment.NewLine &
                             "  • Automatic format detection for mixed batches of supported AGS files" & Environment.NewLine & Environment.NewLine &
                             "VERSION HISTORY" & Environment.NewLine &
                             "---------------" & Environment.NewLine &
                             "Version 2.1.0 — AGS 4.1.1 and AGS 4.2 validation" & Environment.NewLine &
                             "  • Added a separate AGS 4 validation engine with version-specific dictionaries" & Environment.NewLine &
                             "  • Added Automatic, AGS 3.1, AGS 4.1.1 and AGS 4.2 selection modes" & Environment.NewLine &
                             "  • Added AGS 4 group, heading, key, parent, UNIT, ABBR, TYPE, DICT and FILE checks" & Environment.NewLine &
                             "  • Corrected AGS 4.1.1 dictionary handling and DICT_PGRP validation" & Environment.NewLine &
                             "  • Reduced duplicate UNIT and ABBR findings and added unused TYPE information" & Environment.NewLine &
                             "  • Added format-aware result grids, exports and reports" & Environment.NewLine &
                             "  • Existing AGS 3.1 validation behaviour remains unchanged" & Environment.NewLine & Environment.NewLine &
                             "Version 2.0.2 — Improved DICT and user-defined group validation" & Environment.NewLine &
                             "  • Fixed false errors and warnings for valid user-defined groups and headings" & Environment.NewLine &
                             "  • Added DICT-based checking of custom keys and parent-group references" & Environment.NewLine &
                             "  • Improved validation of DICT GROUP and HEADING definitions" & Environment.NewLine &
                             "  • Existing standard AGS validation rules remain unchanged" & Environment.NewLine & Environment.NewLine &
                             "Version 2.0.1 — Valid CODE value handling" & Environment.NewLine &
                             "  • Prevented false warning and information messages when NA is defined" & Environment.NewLine &
                             "    in the CODE group and used by a CODE-controlled field such as CNMT_TYPE" & Environment.NewLine &
                             "  • Existing AGS validation rules remain unchanged" & Environment.NewLine & Environment.NewLine &
                             "Version 2.0.0 — Major validation and reporting update" & Environment.NewLine &
                             "  • Cross-reference validation for ABBR, CODE, DICT and UNIT" & Environment.NewLine &
                             "  • Validation for AGS standard and user-defined headings" & Environment.NewLine &
                             "  • Detection of unused ABBR/CODE/DICT/UNIT entries" & Environment.NewLine &
                             "  • Report filtering and improved export options (CSV, PDF, TXT)" & Environment.NewLine & Environment.NewLine &
                             "Version 1.1.0 — Validation improvements" & Environment.NewLine &
                             "  • Improved character validation and clearer messages" & Environment.NewLine & Environment.NewLine &
                             "Version 1.0.0 — First release" & Environment.NewLine & Environment.NewLine &
                             "FEEDBACK" & Environment.NewLine &
                             "--------" & Environment.NewLine &
                             "We welcome suggestions, bug reports and test samples." & Environment.NewLine &
                             "Please email: feedback@rules-checker.example"

        ' Default button
        AcceptButton = btnOK
    End Sub

    ''' <summary>
    ''' Runs when the user clicks the email link. It hands a mailto URI to the operating system
    ''' instead of sending mail itself, so the result depends entirely on which mail handler is
    ''' registered on the machine.
    ''' </summary>
    Private Sub lnkEmail_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkEmail.LinkClicked
        ' The empty Catch swallows every exception from the launch, for example when no program is
        ' registered for mailto links. The dialog then stays open with no message, and the click
        ' simply does nothing visible.
        Try
            ' UseShellExecute must be True. A mailto URI is not an executable, and only the shell
            ' can resolve it to the registered mail handler. On newer .NET runtimes this property
            ' defaults to False, and the call would then fail.
            Process.Start(New ProcessStartInfo("mailto:feedback@rules-checker.example") With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Because the constructor assigns btnOK as AcceptButton, pressing Enter anywhere on the form
    ''' raises this same Click handler, as well as a mouse click on the button.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Close ends the form whether it was shown modally or modelessly. When it was shown with
        ' ShowDialog, the caller receives control back at this point.
        Me.Close()
    End Sub
End Class
