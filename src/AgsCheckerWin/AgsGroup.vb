''' <summary>
''' One group of an AGS 3.1 file as AgsValidator reads it. Units is as long as Headings, and
''' Rows and RowLineNumbers are parallel lists, each row padded or cut to the heading count.
''' </summary>
Public Class AgsGroup
    ''' <summary>The group token as written, such as "**HOLE" or "**?ICCT".</summary>
    Public Property Name As String = ""
    ''' <summary>The name without "**" or "**?".</summary>
    Public Property BaseName As String = ""
    Public Property StartLine As Integer
    Public Property NonStandard As Boolean
    Public Property Headings As New List(Of String)
    Public Property Units As New List(Of String)
    Public Property Rows As New List(Of List(Of String))
    Public Property RowLineNumbers As New List(Of Integer)
End Class
