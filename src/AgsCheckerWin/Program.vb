Option Strict On

''' <summary>
''' Application entry point for AgsCheckerWin.
''' </summary>
Module Program

    <STAThread()>
    Sub Main()
        Application.EnableVisualStyles()
        ' Must run before any window is created, otherwise it throws
        ' InvalidOperationException.
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New FormMain())
    End Sub

End Module
