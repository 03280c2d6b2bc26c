''' <summary>
''' Job 1: the main window as Program.Main creates it.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub MainWindowOpensReadyWithTheVersionInItsTitle()
        Using form As New FormMain()
            Assert.Equal("Ready", form.lblStatus.Text)
            Assert.Contains("v2.1.0", form.Text)
            Assert.NotNull(form.Icon)
        End Using
    End Sub
End Class
