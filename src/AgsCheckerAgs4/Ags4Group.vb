''' <summary>
''' One group: its rows from the GROUP row on, up to the next GROUP row, blank rows left out.
''' The HEADING, UNIT and TYPE rows are the first rows with those descriptors.
''' </summary>
Friend NotInheritable Class Ags4Group
    Public Property Name As String = ""
    Public ReadOnly Property Rows As New List(Of Ags4Row)()

    Public ReadOnly Property GroupRow As Ags4Row
        Get
            Return Rows(0)
        End Get
    End Property

    Public ReadOnly Property HeadingRow As Ags4Row
        Get
            Return FirstRow("HEADING")
        End Get
    End Property

    Public ReadOnly Property UnitRow As Ags4Row
        Get
            Return FirstRow("UNIT")
        End Get
    End Property

    Public ReadOnly Property TypeRow As Ags4Row
        Get
            Return FirstRow("TYPE")
        End Get
    End Property

    Public ReadOnly Property DataRows As Ags4Row()
        Get
            Return Rows.Where(Function(row) row.Descriptor = "DATA").ToArray()
        End Get
    End Property

    ''' <summary>
    ''' The field index of a heading in the HEADING row, ignoring case and surrounding spaces; -1
    ''' when the heading or the HEADING row is absent.
    ''' </summary>
    Public Function HeadingIndex(heading As String) As Integer
        Dim headings = HeadingRow
        If headings Is Nothing Then Return -1
        For index As Integer = 1 To headings.Fields.Count - 1
            If String.Equals(headings.Fields(index).Trim(), heading, StringComparison.OrdinalIgnoreCase) Then Return index
        Next
        Return -1
    End Function

    Private Function FirstRow(descriptor As String) As Ags4Row
        Return Rows.FirstOrDefault(Function(row) row.Descriptor = descriptor)
    End Function
End Class
