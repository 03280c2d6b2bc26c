' A dialog that lets the user pick how many issues to list per file, exposing the choice as a
' positive count or -1 for all.
Option Strict On
Option Explicit On

Public Class ReportOptionsForm

    Public Sub New()
        InitializeComponent()


        Dim allIdx As Integer = -1
        If cboTake IsNot Nothing AndAlso cboTake.Items IsNot Nothing Then
            ' Prefers 'All' so that no cap is the default; otherwise the first entry is selected,
            ' and an empty list leaves nothing selected.
            allIdx = cboTake.FindStringExact("All")
            If allIdx >= 0 Then
                cboTake.SelectedIndex = allIdx
            ElseIf cboTake.Items.Count > 0 Then
                cboTake.SelectedIndex = 0 ' fall back to the first entry
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns -1 for 'All', no selection, a non-string item, non-numeric text or a value of zero
    ''' or less; -1 is what ReportBuilder.MaxIssuesPerFile treats as no cap.
    ''' </summary>
    Public ReadOnly Property SelectedTakeCount As Integer
        Get
            Dim txt As String = TryCast(cboTake.SelectedItem, String)
            If String.IsNullOrEmpty(txt) Then Return -1
            If String.Equals(txt, "All", StringComparison.OrdinalIgnoreCase) Then Return -1
            Dim n As Integer
            If Integer.TryParse(txt, n) AndAlso n > 0 Then Return n
            Return -1
        End Get
    End Property

    Public ReadOnly Property SelectedMaxIssues As Integer
        Get
            ' Alias of SelectedTakeCount
            Return SelectedTakeCount
        End Get
    End Property


End Class
