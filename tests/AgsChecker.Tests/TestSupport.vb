Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Paths of the AGS files in data/, temporary copies with faults, and calls of FormMain's private
''' handlers and fields, the way the window's own events reach them.
''' </summary>
Friend Module TestSupport
    Friend Function DataFile(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    ''' <summary>
    ''' Writes a copy of a data file, with each pair of texts replaced in turn, to a new temporary
    ''' folder, and returns its path.
    ''' </summary>
    Friend Function FaultyCopy(name As String, ParamArray replacements As String()) As String
        Dim text = File.ReadAllText(DataFile(name))
        For i = 0 To replacements.Length - 1 Step 2
            Assert.Contains(replacements(i), text)
            text = text.Replace(replacements(i), replacements(i + 1))
        Next
        Return WriteTemp(name, text)
    End Function

    Friend Function WriteTemp(name As String, text As String) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "ags-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim target = Path.Combine(folder, name)
        File.WriteAllText(target, text)
        Return target
    End Function

    Friend Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
        Return GetType(FormMain).GetMethod(name, flags).Invoke(target, args)
    End Function

    ''' <summary>
    ''' Runs an action that opens a modal dialog, closes the first dialog that opens, and returns its
    ''' title; Nothing when none opened. A save dialog is first given the name saveAs and saved.
    ''' </summary>
    Friend Function DialogShownBy(action As Action, Optional saveAs As String = Nothing) As String
        Dim title As String = Nothing
        Using closer As New Timer() With {.Interval = 200}
            AddHandler closer.Tick,
                Sub()
                    Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                    Dim save = dialog?.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "Save")
                    If save IsNot Nothing Then
                        dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = saveAs
                        save.PerformClick()
                    ElseIf dialog IsNot Nothing Then
                        title = dialog.Text
                        dialog.Close()
                    End If
                End Sub
            closer.Start()
            action()
        End Using
        Return title
    End Function

    Friend Function PrivateField(Of T)(target As Object, name As String) As T
        Return DirectCast(GetType(FormMain).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target), T)
    End Function
End Module
