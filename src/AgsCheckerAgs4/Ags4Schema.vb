''' <summary>
''' Builds the schema used to validate an AGS 4 document: group and heading definitions, permitted
''' units, data types and abbreviation codes per heading. ForDocument picks the standard dictionary
''' for the requested version, which is parsed from an embedded resource on first use and then
''' cached. It deep-copies that dictionary, then layers the document's own DICT rows and its UNIT,
''' TYPE and ABBR values on top. LoadStandard builds the cached standard through the same
''' ApplyDictionary and AddLookupValues path. ValueAt is the shared field reader that every step
''' relies on for blank and out-of-range handling.
''' </summary>
Friend NotInheritable Class Ags4Schema
    ''' <summary>
    ''' The Lazy wrapper defers reading and parsing the embedded dictionary until a document of this
    ''' version is first checked, and the default Lazy mode runs the factory once even under
    ''' concurrent access.
    ''' </summary>
    Private Shared ReadOnly StandardSchema411 As New Lazy(Of Ags4Schema)(
        Function()
            Return LoadStandard("AgsChecker.Ags4.Standard_dictionary_v4_1_1.ags", "AGS 4.1.1")
        End Function)

    Private Shared ReadOnly StandardSchema420 As New Lazy(Of Ags4Schema)(
        Function()
            Return LoadStandard("AgsChecker.Ags4.Standard_dictionary_v4_2_0.ags", "AGS 4.2")
        End Function)

    Public Property Groups As New Dictionary(Of String, Ags4GroupDefinition)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Units use an ordinal, case-sensitive comparer, unlike the other lookups, so "m" and "M"
    ''' count as different units.
    ''' </summary>
    Public Property Units As New HashSet(Of String)(StringComparer.Ordinal)
    Public Property Types As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public Property Abbreviations As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' canonicalVersion must be exactly "4.1.1" or "4.2"; any other string, including "4.2.0",
    ''' throws ArgumentException.
    ''' </summary>
    Public Shared Function ForDocument(document As Ags4Document, canonicalVersion As String) As Ags4Schema
        Dim baseSchema As Ags4Schema
        Select Case canonicalVersion
            Case "4.1.1"
                baseSchema = StandardSchema411.Value
            Case "4.2"
                baseSchema = StandardSchema420.Value
            Case Else
                Throw New ArgumentException("Unsupported AGS 4 version '" & canonicalVersion & "'.", NameOf(canonicalVersion))
        End Select

        ' The cached standard is shared by every caller, so document-specific groups and headings
        ' are applied to a copy rather than leaking into later documents.
        Dim schema = baseSchema.CloneSchema()
        ' FindGroup may return Nothing when the document has no DICT group; ApplyDictionary then
        ' returns without changes.
        schema.ApplyDictionary(document.FindGroup("DICT"))
        schema.AddLookupValues(document)
        Return schema
    End Function

    Private Shared Function LoadStandard(resourceName As String, formatName As String) As Ags4Schema
        Using stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            If stream Is Nothing Then
                Throw New InvalidOperationException("The embedded " & formatName & " standard dictionary is missing.")
            End If

            Dim standard = Ags4Parser.ParseStream(stream)
            Dim schema As New Ags4Schema()
            schema.ApplyDictionary(standard.FindGroup("DICT"))
            schema.AddLookupValues(standard)
            Return schema
        End Using
    End Function

    ''' <summary>
    ''' Creates new group, heading and abbreviation-set objects so that ApplyDictionary overwriting
    ''' Status or DataType on an existing heading cannot alter the cached standard.
    ''' </summary>
    Private Function CloneSchema() As Ags4Schema
        Dim clone As New Ags4Schema()
        For Each entry In Groups
            Dim sourceGroup = entry.Value
            Dim clonedGroup As New Ags4GroupDefinition() With {
                .Name = sourceGroup.Name,
                .ParentGroup = sourceGroup.ParentGroup
            }
            For Each heading In sourceGroup.Headings
                clonedGroup.Headings.Add(New Ags4HeadingDefinition() With {
                    .GroupName = heading.GroupName,
                    .Name = heading.Name,
                    .Status = heading.Status,
                    .DataType = heading.DataType,
                    .Unit = heading.Unit,
                    .ParentGroup = heading.ParentGroup,
                    .Order = heading.Order
                })
            Next
            clone.Groups.Add(entry.Key, clonedGroup)
        Next

        clone.Units.UnionWith(Units)
        clone.Types.UnionWith(Types)
        For Each entry In Abbreviations
            clone.Abbreviations.Add(entry.Key, New HashSet(Of String)(entry.Value, StringComparer.OrdinalIgnoreCase))
        Next

        Return clone
    End Function

    ''' <summary>
    ''' Merges DICT rows into the existing definitions: GROUP rows set a parent group, and HEADING
    ''' rows create or update a heading. Without DICT_TYPE or DICT_GRP columns nothing is applied;
    ''' other missing columns have index -1 and read as "".
    ''' </summary>
    Private Sub ApplyDictionary(dictGroup As Ags4Group)
        If dictGroup Is Nothing OrElse dictGroup.HeadingRow Is Nothing Then
            Return
        End If

        Dim typeIndex = dictGroup.HeadingIndex("DICT_TYPE")
        Dim groupIndex = dictGroup.HeadingIndex("DICT_GRP")
        Dim headingIndex = dictGroup.HeadingIndex("DICT_HDNG")
        Dim statusIndex = dictGroup.HeadingIndex("DICT_STAT")
        Dim dataTypeIndex = dictGroup.HeadingIndex("DICT_DTYP")
        Dim unitIndex = dictGroup.HeadingIndex("DICT_UNIT")
        Dim parentGroupIndex = dictGroup.HeadingIndex("DICT_PGRP")

        If typeIndex < 0 OrElse groupIndex < 0 Then
            Return
        End If

        For Each row In dictGroup.DataRows
            Dim rowType = ValueAt(row, typeIndex).ToUpperInvariant()
            Dim groupName = ValueAt(row, groupIndex).ToUpperInvariant()
            ' Rows with a blank group are skipped. A row of any type other than GROUP or HEADING
            ' still registers an empty group definition.
            If groupName = "" Then
                Continue For
            End If

            Dim groupDefinition As Ags4GroupDefinition = Nothing
            If Not Groups.TryGetValue(groupName, groupDefinition) Then
                groupDefinition = New Ags4GroupDefinition() With {.Name = groupName}
                Groups.Add(groupName, groupDefinition)
            End If

            If rowType = "GROUP" Then
                groupDefinition.ParentGroup = ValueAt(row, parentGroupIndex).ToUpperInvariant()
            ElseIf rowType = "HEADING" Then
                Dim headingName = ValueAt(row, headingIndex).ToUpperInvariant()
                If headingName <> "" Then
                    Dim headingDefinition = groupDefinition.FindHeading(headingName)
                    If headingDefinition Is Nothing Then
                        ' Order is the heading count before the add, so new headings number 0, 1,
                        ' 2 in order of first appearance. A heading already defined keeps its
                        ' order, but its status, type, unit and parent are overwritten below, with
                        ' "" if the document leaves those columns blank.
                        headingDefinition = New Ags4HeadingDefinition() With {
                            .GroupName = groupName,
                            .Name = headingName,
                            .Order = groupDefinition.Headings.Count
                        }
                        groupDefinition.Headings.Add(headingDefinition)
                    End If
                    headingDefinition.Status = ValueAt(row, statusIndex).ToUpperInvariant()
                    headingDefinition.DataType = ValueAt(row, dataTypeIndex).ToUpperInvariant()
                    ' The unit is not uppercased, because Units are matched case-sensitively.
                    headingDefinition.Unit = ValueAt(row, unitIndex)
                    headingDefinition.ParentGroup = ValueAt(row, parentGroupIndex).ToUpperInvariant()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values are only added, never removed, so a document can extend the standard lookups but not
    ''' narrow them.
    ''' </summary>
    Private Sub AddLookupValues(document As Ags4Document)
        AddSingleColumnValues(document.FindGroup("UNIT"), "UNIT_UNIT", Units)
        AddSingleColumnValues(document.FindGroup("TYPE"), "TYPE_TYPE", Types)

        Dim abbreviationGroup = document.FindGroup("ABBR")
        If abbreviationGroup Is Nothing Then
            Return
        End If

        Dim headingIndex = abbreviationGroup.HeadingIndex("ABBR_HDNG")
        Dim codeIndex = abbreviationGroup.HeadingIndex("ABBR_CODE")
        If headingIndex < 0 OrElse codeIndex < 0 Then
            Return
        End If

        For Each row In abbreviationGroup.DataRows
            Dim heading = ValueAt(row, headingIndex)
            Dim code = ValueAt(row, codeIndex)
            If heading = "" OrElse code = "" Then
                Continue For
            End If

            Dim values As HashSet(Of String) = Nothing
            ' ABBR_HDNG is not uppercased here, but the dictionary's comparer ignores case, so
            ' "sample_type" and "SAMPLE_TYPE" share one set.
            If Not Abbreviations.TryGetValue(heading, values) Then
                values = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Abbreviations.Add(heading, values)
            End If
            ' Duplicate codes, including ones differing only in case, are ignored by the set.
            values.Add(code)
        Next
    End Sub

    Private Shared Sub AddSingleColumnValues(group As Ags4Group, heading As String, target As HashSet(Of String))
        If group Is Nothing Then
            Return
        End If

        Dim index = group.HeadingIndex(heading)
        If index < 0 Then
            Return
        End If

        For Each row In group.DataRows
            Dim value = ValueAt(row, index)
            If value <> "" Then
                target.Add(value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns "" for a null row, a negative index (a missing heading), or an index past the row's
    ''' fields. For example, index 5 on a three-field row gives "". Otherwise the field is returned
    ''' with surrounding whitespace trimmed, so blank checks elsewhere also treat whitespace-only
    ''' fields as empty.
    ''' </summary>
    Friend Shared Function ValueAt(row As Ags4Row, index As Integer) As String
        If row Is Nothing OrElse index < 0 OrElse index >= row.Fields.Count Then
            Return ""
        End If

        Return row.Fields(index).Trim()
    End Function
End Class
