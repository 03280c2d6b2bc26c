''' <summary>
''' A heading as the dictionary defines it. IsKey and IsRequired are read from the DICT_STAT
''' status, such as KEY, REQUIRED or KEY+REQUIRED.
''' </summary>
Friend NotInheritable Class Ags4HeadingDefinition
    Public Property GroupName As String = ""
    Public Property Name As String = ""
    Public Property Status As String = ""
    Public Property DataType As String = ""
    Public Property Unit As String = ""
    Public Property ParentGroup As String = ""
    Public Property Order As Integer

    Public ReadOnly Property IsKey As Boolean
        Get
            Return HasStatus("KEY")
        End Get
    End Property

    Public ReadOnly Property IsRequired As Boolean
        Get
            Return HasStatus("REQUIRED")
        End Get
    End Property

    Private Function HasStatus(part As String) As Boolean
        Return Status.Split("+"c).Any(Function(item) item.Trim().Equals(part, StringComparison.OrdinalIgnoreCase))
    End Function
End Class
