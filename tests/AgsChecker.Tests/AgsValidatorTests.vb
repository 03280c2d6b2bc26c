''' <summary>
''' The AGS 3.1 checker's rules on copies of the clean AGS 3.1 file with one text replaced, and
''' AgsAnalyzer's reading of continued headings and continuation rows.
''' </summary>
Public Class AgsValidatorTests
    ''' <summary>
    ''' Each case below edits a copy of this clean AGS 3.1 file.
    ''' </summary>
    Private Const Clean As String = "ags3_1_clean.ags"

    ''' <summary>
    ''' The cases cover a non-ASCII byte, a removed UNITS line, an unquoted field, text in a numeric
    ''' field, an abbreviation code missing from the file, which is only a WARNING, and a 4.0
    ''' version.
    ''' </summary>
    <Theory>
    <InlineData("""Harbour Road""", """Harbour Road°""", "ERROR", "Rule 1", 4, "**PROJ")>
    <InlineData("""<UNITS>"","""",""m"",""m"",""m"",""m""" & vbCrLf, "", "ERROR", "Rule 18", 8, "**HOLE")>
    <InlineData("""BH1"",""CP""", "BH1,""CP""", "ERROR", "Rule 8", 9, "**HOLE")>
    <InlineData("""12.50""", """abc""", "ERROR", "Rule 7 (numeric)", 9, "**HOLE")>
    <InlineData("""Dense grey SAND"",""301""", """Dense grey SAND"",""999""", "WARNING", "ABBR", 16, "**GEOL")>
    <InlineData("""3.1""", """4.0""", "ERROR", "Version", 4, "**PROJ")>
    Public Sub RuleFaultsAreFoundAtTheirLine(find As String, replacement As String, severity As String, rule As String, line As Integer, group As String)
        Dim issues = AgsValidator.Validate(FaultyCopy(Clean, find, replacement))
        ' Unlike the AGS 4 tests, the group name must match as well.
        Assert.Contains(issues, Function(i) i.Severity = severity AndAlso i.RuleRef = rule AndAlso i.LineNumber = line AndAlso i.GroupName = group)
    End Sub

    ' A UNITS line continued on a second "<UNITS>" line; a short data row completed by its <CONT>
    ' row; LEMC rows that differ only in the specimen depth.
    <Theory>
    <InlineData("""<UNITS>"","""",""m"",""m"",""m"",""m""", """<UNITS>"",""""," & vbCrLf & """<UNITS>"",""m"",""m"",""m"",""m""")>
    <InlineData("""Firm grey CLAY"",""201""", """Firm grey CLAY""" & vbCrLf & """<CONT>"","""","""","""",""201""")>
    <InlineData("""**ABBR""", """**LEMC""" & vbCrLf & """*HOLE_ID"",""*SAMP_TOP"",""*SAMP_REF"",""*SAMP_TYPE"",""*SPEC_REF"",""*SPEC_DPTH""" & vbCrLf &
        """<UNITS>"",""m"","""","""","""",""m""" & vbCrLf & """BH1"",""1.00"",""1"",""U"",""1"",""1.10""" & vbCrLf & """BH1"",""1.00"",""1"",""U"",""1"",""1.20""" & vbCrLf & """**ABBR""")>
    Public Sub ValidContinuationsAndKeysGiveNoError(find As String, replacement As String)
        ' Warnings may remain; the case fails only on an ERROR.
        Dim issues = AgsValidator.Validate(FaultyCopy(Clean, find, replacement))
        Assert.DoesNotContain(issues, Function(i) i.Severity = "ERROR")
    End Sub

    <Fact>
    Public Sub AnalyzerReadsContinuedHeadingsAndSkipsContinuationRows()
        ' Two find and replace pairs are applied. The first splits the PROJ headings after their
        ' trailing comma so that they continue onto the next line. The second adds a <CONT> row
        ' after BH2.
        Dim file = FaultyCopy(Clean,
                              """*PROJ_ID"",""*PROJ_NAME"",", """*PROJ_ID"",""*PROJ_NAME""," & vbCrLf,
                              """BH2"",""CP"",""523190.75"",""178470.30"",""12.80"",""20.00""" & vbCrLf,
                              """BH2"",""CP"",""523190.75"",""178470.30"",""12.80"",""20.00""" & vbCrLf & """<CONT>"","""",""5""" & vbCrLf)
        Dim summary = AgsAnalyzer.Analyze(file)
        Assert.Equal({"3.1", "P031", "Harbour Road"}, {summary.AgsVersion, summary.ProjId, summary.ProjName})
        ' There are 29 lines, the clean file's 27 plus the two added. Boreholes stays 2 because
        ' Analyze skips <CONT> rows, and the PROJ values are still found because TrimTrailingEmpty
        ' drops the empty item after the comma.
        Assert.Equal({2, 29, 5}, {summary.Boreholes, summary.TotalLines, summary.TotalGroups})
    End Sub
End Class
