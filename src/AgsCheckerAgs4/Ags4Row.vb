''' <summary>
''' One physical row. Fields hold the unquoted values; a blank row has none.
''' </summary>
Friend NotInheritable Class Ags4Row
    Public Property LineNumber As Integer
    Public Property RawText As String = ""
    ''' <summary>CRLF, LF or CR as read, or "" for a last line with no ending.</summary>
    Public Property LineEnding As String = ""
    Public ReadOnly Property Fields As New List(Of String)()
    ''' <summary>"" for a well-formed row, otherwise the Rule 5 message.</summary>
    Public Property ParseError As String = ""

    Public ReadOnly Property Descriptor As String
        Get
            Return If(Fields.Count > 0, Fields(0), "")
        End Get
    End Property
End Class
