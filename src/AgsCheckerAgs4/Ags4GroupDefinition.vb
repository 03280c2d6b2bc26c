''' <summary>
''' A group as the dictionary defines it, with its headings in dictionary order.
''' </summary>
Friend NotInheritable Class Ags4GroupDefinition
    Public Property Name As String = ""
    Public Property ParentGroup As String = ""
    Public ReadOnly Property Headings As New List(Of Ags4HeadingDefinition)()

    ''' <summary>The heading of that name, ignoring case, or Nothing.</summary>
    Public Function FindHeading(name As String) As Ags4HeadingDefinition
        Return Headings.FirstOrDefault(Function(heading) String.Equals(heading.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function
End Class
