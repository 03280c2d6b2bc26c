''' <summary>
''' One parsed AGS 4 file: every physical row in file order, and the groups in file order with
''' repeated groups kept.
''' </summary>
Friend NotInheritable Class Ags4Document
    Public ReadOnly Property Rows As New List(Of Ags4Row)()
    Public ReadOnly Property Groups As New List(Of Ags4Group)()
    ''' <summary>Line numbers of the rows that hold a byte outside ASCII.</summary>
    Public ReadOnly Property NonAsciiLines As New List(Of Integer)()

    Public ReadOnly Property TotalLines As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' The first group of that name, ignoring case, or Nothing.
    ''' </summary>
    Public Function FindGroup(name As String) As Ags4Group
        Return Groups.FirstOrDefault(Function(group) String.Equals(group.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function
End Class
