''' <summary>
'''   Key-field definitions per AGS 3.1 group. Each KEY group maps to a list of
'''   <see cref="KeyDef"/>; fields written with "?" are optional (may be blank).
''' </summary>
Public Module KeyUniqueMap

    ''' <summary>
    ''' Immutable description of one key field: Name and OptionalField are set once in the
    ''' constructor and exposed as read-only fields, and instances are produced by KD while the map
    ''' is built.
    ''' </summary>
    Public NotInheritable Class KeyDef
        Public ReadOnly Name As String
        ''' <summary>True  -  field is in the KEY group but is OPTIONAL (may be blank).</summary>
        Public ReadOnly OptionalField As Boolean

        ''' <summary>
        ''' Stores the arguments as given with no checks; KD strips the * and ? markers before the
        ''' name arrives here.
        ''' </summary>
        Public Sub New(name As String, optionalField As Boolean)
            Me.Name = name
            Me.OptionalField = optionalField
        End Sub

        ''' <summary>
        ''' Rebuilds the marker form from the two fields, so required HOLE_ID gives "*HOLE_ID" and
        ''' optional HOLE_ID gives "*?HOLE_ID"; because KD also accepts a bare "?" prefix or no
        ''' prefix, the returned text can differ from the raw definition, e.g. "PTIM_DATE" comes
        ''' back as "*PTIM_DATE".
        ''' </summary>
        Public Overrides Function ToString() As String
            If Not OptionalField Then Return "*" & [Name]
            Return "*?" & [Name]
        End Function
    End Class

    ''' <summary>
    ''' Cache for the group table; it stays Nothing until KeysByGroup is first read, after which the
    ''' same dictionary is returned on every call.
    ''' </summary>
    Private _map As Dictionary(Of String, List(Of KeyDef))

    ''' <summary>
    ''' Lookups are case-insensitive because Build creates the dictionary with
    ''' StringComparer.OrdinalIgnoreCase, so "geol" and "GEOL" find the same list; indexing a group
    ''' that is not in the table throws KeyNotFoundException, so callers checking arbitrary group
    ''' names need ContainsKey or TryGetValue.
    ''' </summary>
    Public ReadOnly Property KeysByGroup As IReadOnlyDictionary(Of String, List(Of KeyDef))
        Get
            If _map Is Nothing Then _map = Build()
            Return _map
        End Get
    End Property

    ''' <summary>
    ''' Parses one raw key definition into a KeyDef. Examples: "*PROJ_ID" gives (PROJ_ID, required);
    ''' "*?HOLE_ID" gives (HOLE_ID, optional); " ?X " is trimmed to "?X" and gives (X, optional);
    ''' "PTIM_DATE" has no marker and gives (PTIM_DATE, required).
    ''' </summary>
    Private Function KD(raw As String) As KeyDef
        Dim n = raw.Trim()
        ' Optionality is decided only from the leading characters before they are stripped: "*?"
        ' or a lone leading "?" counts, while "**?X" does not, since it starts with neither, yet
        ' it still becomes the name X after the trim below.
        Dim o = n.StartsWith("*?") OrElse n.StartsWith("?")
        ' TrimStart removes any run of leading * and ? characters in any mix, so the stored name
        ' carries no markers; a raw value made only of markers, such as "*?", yields an empty
        ' name.
        n = n.TrimStart("*"c, "?"c)
        Return New KeyDef(n, o)
    End Function

    ''' <summary>
    ''' Creates the full table in one collection initializer; each entry calls Add, so a repeated
    ''' group name, including one differing only in case under the case-insensitive comparer, would
    ''' throw ArgumentException here on the first read of KeysByGroup. Every group receives its own
    ''' new List, so groups that list the same HOLE_ID, SAMP_* and SPEC_* fields share no instances,
    ''' and each list keeps the field order written below.
    ''' </summary>
    Private Function Build() As Dictionary(Of String, List(Of KeyDef))
        ' Groups mix required and optional fields: BKFL, GMJT and MONR mark every field with *?,
        ' IPRM and IRES make only their trailing TESN field optional, and the PTIM and WSTK
        ' entries write some names without * which KD still treats as required.
        Return New Dictionary(Of String, List(Of KeyDef))(StringComparer.OrdinalIgnoreCase) From {
            {"PROJ", New List(Of KeyDef) From {KD("*PROJ_ID")}},
            {"ABBR", New List(Of KeyDef) From {KD("*ABBR_HDNG"), KD("*ABBR_CODE")}},
            {"BKFL", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?BKFL_TOP")}},
            {"BTVT", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?BTVT_TREF"), KD("*?BTVT_DPTH")}},
            {"CDIA", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*CDIA_CDEP"), KD("*CDIA_HOLE")}},
            {"CLSS", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE"), KD("*SPEC_REF"), KD("*SPEC_DPTH")}},
            {"CNMT", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE"), KD("*SPEC_REF"), KD("*SPEC_DPTH"),
                                              KD("*CNMT_TYPE"), KD("*CNMT_TTYP")}},
            {"CODE", New List(Of KeyDef) From {KD("*CODE_CODE")}},
            {"CONG", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE"), KD("*SPEC_REF"), KD("*SPEC_DPTH")}},
            {"CONS", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE"), KD("*SPEC_REF"), KD("*SPEC_DPTH"),
                                              KD("*CONS_INCN")}},
            {"CORE", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*CORE_TOP"), KD("*CORE_BOT")}},
            {"DETL", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*DETL_TOP"), KD("*DETL_BASE")}},
            {"DICT", New List(Of KeyDef) From {KD("*DICT_TYPE"), KD("*DICT_GRP"), KD("*DICT_HDNG")}},
            {"DISC", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*DISC_TOP"), KD("*DISC_BASE"),
                                              KD("*FRAC_SET"), KD("*DISC_NUMB")}},
            {"DPRB", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*DPRB_DPTH")}},
            {"DPRG", New List(Of KeyDef) From {KD("*HOLE_ID")}},
            {"DREM", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*DREM_DPTH")}},
            {"FILE", New List(Of KeyDef) From {KD("*FILE_FSET"), KD("*FILE_NAME")}},
            {"FLSH", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*FLSH_FROM"), KD("*FLSH_TO")}},
            {"FRAC", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*FRAC_TOP"), KD("*FRAC_BASE"),
                                              KD("*FRAC_SET")}},
            {"GEOL", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*GEOL_TOP"), KD("*GEOL_BASE")}},
            {"GMJT", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?GMJT_DPTH"), KD("*?GMJT_TESN")}},
            {"GRAD", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE"), KD("*SPEC_REF"), KD("*SPEC_DPTH"),
                                              KD("*GRAD_SIZE")}},
            {"HDIA", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*HDIA_HDEP")}},
            {"HDPH", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?HDPH_TOP")}},
            {"HOLE", New List(Of KeyDef) From {KD("*HOLE_ID")}},
            {"HORN", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?HORN_TOP"), KD("*?HORN_BASE")}},
            {"IPRM", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*IPRM_TOP"), KD("*IPRM_BASE"),
                                              KD("*IPRM_STG"), KD("*?IPRM_TESN")}},
            {"IRES", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*IRES_DPTH"), KD("*?IRES_TESN")}},
            {"ISPT", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*ISPT_TOP")}},
            {"ISTR", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?ISTR_TOP"), KD("*?ISTR_TESN")}},
            {"IVAN", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*IVAN_DPTH"), KD("*IVAN_TESN")}},
            {"LEMC", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?SAMP_TOP"), KD("*?SAMP_REF"),
                                              KD("*?SAMP_TYPE"), KD("*?SPEC_REF"), KD("*?SPEC_DPTH")}},
            {"MONP", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?MONP_DIS"), KD("*?MONP_ID")}},
            {"MONR", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?MONP_DIS"), KD("*?MONP_ID"),
                                              KD("*?MONR_DATE"), KD("*?MONR_TIME")}},
            {"POBS", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*PREF_TDEP"), KD("*POBS_DATE"), KD("*POBS_TIME")}},
            {"PREF", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*PREF_TDEP")}},
            {"PRTD", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*PRTD_TREF"), KD("*PRTD_DPTH"),
                                              KD("*PRTD_SEQ")}},
            {"PRTG", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*PRTD_TREF"), KD("*PRTD_DPTH")}},
            {"PRTL", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*PRTD_TREF"), KD("*PRTD_DPTH"),
                                              KD("*PRTL_LNO")}},
            {"PTIM", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("PTIM_DATE"), KD("PTIM_TIME")}},
            {"PTST", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE"), KD("*SPEC_REF"), KD("*SPEC_DPTH"), KD("*PTST_TESN")}},
            {"PUMP", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*PUMP_DATE"), KD("*PUMP_TIME")}},
            {"ROCK", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE"), KD("*SPEC_REF"), KD("*SPEC_DPTH")}},
            {"SAMP", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE")}},
            {"SHBG", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE"), KD("*SPEC_REF"), KD("*SPEC_DPTH")}},
            {"SHBT", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE"), KD("*SPEC_REF"), KD("*SPEC_DPTH"), KD("*SHBT_TESN")}},
            {"STCN", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*STCN_DPTH")}},
            {"TPHA", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?TPHA_TOP"), KD("*?TPHA_BASE")}},
            {"TREM", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?TREM_DATE"), KD("*?TREM_TIME")}},
            {"TRIG", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE"), KD("*SPEC_REF"), KD("*SPEC_DPTH")}},
            {"TRIX", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*SAMP_TOP"), KD("*SAMP_REF"),
                                              KD("*SAMP_TYPE"), KD("*SPEC_REF"), KD("*SPEC_DPTH"), KD("*TRIX_TESN")}},
            {"UNIT", New List(Of KeyDef) From {KD("*UNIT_UNIT")}},
            {"WETH", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("*WETH_TOP"), KD("*WETH_BASE")}},
            {"WLBG", New List(Of KeyDef) From {KD("*?HOLE_ID"), KD("*?WLBG_DATE"), KD("*?WLBG_TIME")}},
            {"WSTK", New List(Of KeyDef) From {KD("*HOLE_ID"), KD("WSTK_DEP"), KD("WSTK_NMIN")}}
        }
    End Function
End Module
