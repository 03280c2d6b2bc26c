''' <summary>
''' Reads an AGS 4 file into physical rows and groups. Malformed content never throws: each row
''' keeps its own line ending and quoting fault, and the validator reports them.
''' </summary>
Friend NotInheritable Class Ags4Parser
    Private Const QuotingError As String = "Each field must be enclosed in double quotes and the fields must be separated by commas."

    Private Sub New()
    End Sub

    Public Shared Function ParseFile(path As String) As Ags4Document
        Return Parse(File.ReadAllBytes(path))
    End Function

    Public Shared Function ParseStream(stream As Stream) As Ags4Document
        Using buffer As New MemoryStream()
            stream.CopyTo(buffer)
            Return Parse(buffer.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Each byte becomes one character, so a byte above 127 marks its line as non-ASCII. A row ends
    ''' at CRLF, LF or a lone CR, and that ending is kept on the row. A last line with no ending is
    ''' still a row, with an empty ending.
    ''' </summary>
    Private Shared Function Parse(bytes As Byte()) As Ags4Document
        Dim document As New Ags4Document()
        Dim text As New StringBuilder()
        Dim nonAscii As Boolean = False
        Dim index As Integer = 0
        While index < bytes.Length
            Dim value = bytes(index)
            If value = 13 OrElse value = 10 Then
                Dim ending As String = If(value = 10, vbLf, vbCr)
                If value = 13 AndAlso index + 1 < bytes.Length AndAlso bytes(index + 1) = 10 Then
                    ending = vbCrLf
                    index += 1
                End If
                AddRow(document, text.ToString(), ending, nonAscii)
                text.Clear()
                nonAscii = False
            Else
                If value > 127 Then nonAscii = True
                text.Append(ChrW(value))
            End If
            index += 1
        End While
        If text.Length > 0 Then AddRow(document, text.ToString(), "", nonAscii)
        Return document
    End Function

    ''' <summary>
    ''' A GROUP row starts a new group. Any other row with fields joins the latest group; blank rows
    ''' and rows before the first GROUP row belong to no group.
    ''' </summary>
    Private Shared Sub AddRow(document As Ags4Document, text As String, ending As String, nonAscii As Boolean)
        Dim row As New Ags4Row() With {
            .LineNumber = document.Rows.Count + 1,
            .RawText = text,
            .LineEnding = ending
        }
        row.ParseError = SplitFields(text, row.Fields)
        document.Rows.Add(row)
        If nonAscii Then document.NonAsciiLines.Add(row.LineNumber)

        If row.Descriptor = "GROUP" Then
            Dim group As New Ags4Group() With {.Name = Ags4Schema.ValueAt(row, 1)}
            group.Rows.Add(row)
            document.Groups.Add(group)
        ElseIf row.Fields.Count > 0 AndAlso document.Groups.Count > 0 Then
            document.Groups(document.Groups.Count - 1).Rows.Add(row)
        End If
    End Sub

    ''' <summary>
    ''' Fills fields with the unquoted values, doubled quotes read as one quote. Text that is not
    ''' inside quotes is kept in its field, and the Rule 5 message is returned; "" when every field
    ''' is quoted. An empty line has no fields.
    ''' </summary>
    Private Shared Function SplitFields(text As String, fields As List(Of String)) As String
        If text = "" Then Return ""
        Dim problem As String = ""
        Dim position As Integer = 0
        Do
            Dim value As New StringBuilder()
            ' True once the field's opening quote has found its closing quote.
            Dim closed As Boolean = False
            If position < text.Length AndAlso text(position) = """"c Then
                position += 1
                While position < text.Length
                    If text(position) <> """"c Then
                        value.Append(text(position))
                    ElseIf position + 1 < text.Length AndAlso text(position + 1) = """"c Then
                        value.Append(""""c)
                        position += 1
                    Else
                        closed = True
                        position += 1
                        Exit While
                    End If
                    position += 1
                End While
            End If
            ' Anything between a closing quote (or the field start) and the next comma is unquoted.
            While position < text.Length AndAlso text(position) <> ","c
                value.Append(text(position))
                position += 1
                closed = False
            End While
            If Not closed Then problem = QuotingError
            fields.Add(value.ToString())
            If position >= text.Length Then Return problem
            position += 1
        Loop
    End Function
End Class
