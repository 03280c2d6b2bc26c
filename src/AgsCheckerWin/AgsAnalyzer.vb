''' <summary>
''' Summarises an AGS 3.1 file for the report: its AGS version, project id and name from the first
''' **PROJ row, the number of boreholes (the **HOLE data rows) and its line and group counts.
''' Lines are split with AgsValidator's own CSV reader.
''' </summary>
Public Module AgsAnalyzer

    Public Function Analyze(path As String) As AgsFileSummary
        Dim lines = File.ReadAllLines(path, Encoding.ASCII)
        Dim summary As New AgsFileSummary With {.FilePath = path, .TotalLines = lines.Length}
        Dim groupName As String = ""
        Dim headings As New List(Of String)
        Dim projRead As Boolean = False

        For Each line In lines
            If String.IsNullOrWhiteSpace(line) Then Continue For
            Dim items = AgsValidator.ParseCsvLine(line)
            Dim first = items(0).Trim()
            If first.StartsWith("**") Then
                summary.TotalGroups += 1
                groupName = first
                headings = New List(Of String)
            ElseIf first.StartsWith("*") Then
                ' A continued HEADINGS line ends with a comma; its empty last item is dropped.
                AgsValidator.TrimTrailingEmpty(items)
                headings.AddRange(items)
            ElseIf first.Equals("<UNITS>", StringComparison.OrdinalIgnoreCase) OrElse first.Equals("<CONT>", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            ElseIf groupName.Equals("**HOLE", StringComparison.OrdinalIgnoreCase) Then
                summary.Boreholes += 1
            ElseIf groupName.Equals("**PROJ", StringComparison.OrdinalIgnoreCase) AndAlso Not projRead Then
                projRead = True
                summary.ProjId = ValueOf(headings, items, "*PROJ_ID")
                summary.ProjName = ValueOf(headings, items, "*PROJ_NAME")
                summary.AgsVersion = ValueOf(headings, items, "*PROJ_AGS")
            End If
        Next

        Return summary
    End Function

    Private Function ValueOf(headings As List(Of String), row As List(Of String), heading As String) As String
        Dim index = headings.FindIndex(Function(h) h.Trim().Equals(heading, StringComparison.OrdinalIgnoreCase))
        Return If(index >= 0 AndAlso index < row.Count, row(index).Trim(), "")
    End Function

End Module
