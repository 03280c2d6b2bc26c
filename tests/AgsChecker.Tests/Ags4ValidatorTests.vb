''' <summary>
''' The AGS 4 engine: detection, validation against the embedded dictionaries, the report summary,
''' and the parser and rule faults that the checks rest on. Faulty files are copies of the clean
''' AGS 4.1.1 file with one text replaced.
''' </summary>
Public Class Ags4ValidatorTests
    ''' <summary>
    ''' Each faulty file is a copy of this clean AGS 4.1.1 file with one text replaced.
    ''' </summary>
    Private Const Clean As String = "ags4_1_1_clean.ags"
    Private Const LastRow As String = """DATA"",""BH2"",""0.00"",""20.00"",""Firm grey CLAY""" & vbCrLf

    <Fact>
    Public Sub DetectFindsTheAgs4RowsAndTheDeclaredVersion()
        Dim ags4 = Ags4Validator.Detect(DataFile(Clean))
        Assert.True(ags4.IsAgs4)
        Assert.Equal("4.1.1", ags4.DeclaredVersion)
        Assert.False(Ags4Validator.Detect(DataFile("ags3_1_clean.ags")).IsAgs4)
        ' Detect does not throw for a file that cannot be read: it returns IsAgs4 False and puts
        ' the failure in Reason.
        Dim missing = Ags4Validator.Detect(Path.Combine(Path.GetTempPath(), "no-such-file.ags"))
        Assert.False(missing.IsAgs4)
        Assert.StartsWith("The file could not be inspected", missing.Reason)
    End Sub

    <Theory>
    <InlineData("ags4_1_1_clean.ags")>
    <InlineData("ags4_2_clean.ags")>
    Public Sub AWellFormedFileOfEachVersionHasNoFindings(name As String)
        Assert.Empty(Ags4Validator.Validate(DataFile(name)))
    End Sub

    <Fact>
    Public Sub AnalyzeSummarisesProjectLocationsGroupsAndLines()
        Dim summary = Ags4Validator.Analyze(DataFile(Clean))
        Assert.Equal({"4.1.1", "P001", "Harbour Road"}, {summary.DeclaredVersion, summary.ProjectId, summary.ProjectName})
        ' TotalLines is the parser's physical row count, so 49 matches the line of LastRow.
        Assert.Equal({2, 7, 49}, {summary.LocationCount, summary.TotalGroups, summary.TotalLines})
    End Sub

    <Theory>
    <InlineData("""metre""" & vbCrLf, """metre""" & vbLf, "Rule 2a", 17)>
    <InlineData(LastRow, """DATA"",""BH2"",""0.00"",""20.00"",""Firm grey CLAY""", "Rule 2a", 49)>
    <InlineData("""DATA"",""BH1"",""CP""", """DATA"",BH1,""CP""", "Rule 5", 40)>
    <InlineData("""DATA"",""X"",""Text""", """DATA"",""X"",""Text", "Rule 5", 28)>
    <InlineData("""Harbour Road""", """Harbour Road°""", "Rule 1", 5)>
    <InlineData("""DATA"",""2DP""", """DTA"",""2DP""", "Rule 3", 24)>
    Public Sub ParserFaultsAreFoundAtTheirLine(find As String, replacement As String, rule As String, line As Integer)
        ' AssertFinding needs one matching ERROR; other findings in the same file do not fail the
        ' case.
        AssertFinding(FaultyCopy(Clean, find, replacement), rule, line)
    End Sub

    <Theory>
    <InlineData(LastRow, LastRow & vbCrLf & """GROUP"",""ABBR""" & vbCrLf & """HEADING"",""ABBR_HDNG"",""ABBR_CODE"",""ABBR_DESC""" & vbCrLf & """UNIT"","""","""",""""" & vbCrLf & """TYPE"",""X"",""X"",""X""" & vbCrLf & """DATA"",""LOCA_TYPE"",""RC"",""Rotary core""" & vbCrLf, "Rule 2", 51)>
    <InlineData("""TYPE"",""ID"",""2DP"",""2DP"",""X""" & vbCrLf, "", "Rule 2b", 43)>
    <InlineData("""DATA"",""BH2"",""CP"",""523190.75"",""178470.30"",""12.80"",""20.00""", """DATA"",""BH2"",""CP"",""523190.75"",""178470.30"",""12.80""", "Rule 4", 41)>
    <InlineData("""PROJ_CLNT""", """PROJ_XXXX""", "Rule 9", 2)>
    <InlineData("""PROJ_LOC"",""PROJ_CLNT""", """PROJ_CLNT"",""PROJ_LOC""", "Rule 7", 2)>
    <InlineData("""12.50""", """12.5""", "Rule 8", 40)>
    <InlineData("""BH1"",""1.20"",""15.00""", """BH1"",""0.00"",""1.20""", "Rule 10a", 48)>
    <InlineData("""Soft brown sandy CLAY""", """""", "Rule 10b", 47)>
    <InlineData("""BH2"",""0.00""", """BH9"",""0.00""", "Rule 10c", 49)>
    <InlineData("""UNIT"","""","""",""m"",""m"",""m"",""m""", """UNIT"","""","""",""m"",""m"",""mm"",""m""", "Rule 15", 38)>
    <InlineData("""4.1.1""", """""", "Version", 11)>
    <InlineData("""4.1.1""", """4.0.4""", "Version", 11)>
    Public Sub RuleFaultsAreFoundAtTheirLine(find As String, replacement As String, rule As String, line As Integer)
        AssertFinding(FaultyCopy(Clean, find, replacement), rule, line)
    End Sub

    <Fact>
    Public Sub AnUnknownGroupNeedsTheFilesDictGroup()
        Dim group = """GROUP"",""XTRA""" & vbCrLf & """HEADING"",""XTRA_ID""" & vbCrLf & """UNIT"",""""" & vbCrLf & """TYPE"",""ID""" & vbCrLf & """DATA"",""X1""" & vbCrLf
        Dim withoutDict = FaultyCopy(Clean, LastRow, LastRow & vbCrLf & group)
        AssertFinding(withoutDict, "Rule 9", 51)
        AssertFinding(withoutDict, "Rule 18", 0)

        Dim dict = """GROUP"",""DICT""" & vbCrLf &
                   """HEADING"",""DICT_TYPE"",""DICT_GRP"",""DICT_HDNG"",""DICT_STAT"",""DICT_DTYP"",""DICT_PGRP""" & vbCrLf &
                   """UNIT"","""","""","""","""","""",""""" & vbCrLf &
                   """TYPE"",""X"",""X"",""X"",""X"",""X"",""X""" & vbCrLf &
                   """DATA"",""GROUP"",""XTRA"","""","""","""",""-""" & vbCrLf &
                   """DATA"",""HEADING"",""XTRA"",""XTRA_ID"",""KEY"",""ID"",""""" & vbCrLf
        ' Once the file's own DICT group defines XTRA and its KEY heading, the same group gives no
        ' findings at all.
        Assert.Empty(Ags4Validator.Validate(FaultyCopy(Clean, LastRow, LastRow & vbCrLf & dict & vbCrLf & group)))
    End Sub

    Private Shared Sub AssertFinding(file As String, rule As String, line As Integer)
        Dim issues = Ags4Validator.Validate(file)
        Assert.Contains(issues, Function(i) i.Severity = "ERROR" AndAlso i.RuleRef = rule AndAlso i.LineNumber = line)
    End Sub
End Class
