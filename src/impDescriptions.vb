''' <summary>
''' Builds short text descriptions of Decal world objects for display. GenerateDescription picks a
''' template of {Tag} placeholders by the object's Category and walks it, passing each tag to
''' ProcessTag, then collapses repeated spaces. ProcessTag reads one property from the object and
''' formats it, returning an empty string when the property is absent or a lookup fails. Spell and
''' skill names come from shared Decal tables only while DataAvailable is True; otherwise numeric
''' ids are shown. Imbue names come from the ImbueData list, and every member is shared.
''' </summary>
Friend Class impDescriptions

    ''' <summary>
    ''' Decal lookup tables that turn ids into names. ProcessTag reads spells and skills from them
    ''' only when DataAvailable is True, and reads materials through the MAT tag.
    ''' </summary>
    Friend Shared tableSpells As Decal.Filters.SpellTable
    Friend Shared tableComponents As Decal.Filters.ComponentTable
    Friend Shared tableSkills As Decal.Filters.SkillTable
    Friend Shared tableMaterials As Decal.Filters.MaterialTable
    Friend Shared tableSpecies As Decal.Filters.SpeciesTable
    ''' <summary>
    ''' When False, SKILL shows "S:" plus the skill id, SPELLS shows spell ids, and WLDSK shows the
    ''' raw skill id instead of names.
    ''' </summary>
    Friend Shared DataAvailable As Boolean = False
    ''' <summary>
    ''' Creating this instance empties the shared imbue list, so IMBUE finds nothing until
    ''' ImbueData.Load has filled it. A failed lookup throws, which ProcessTag catches and turns
    ''' into an empty tag.
    ''' </summary>
    Friend Shared tableImbues As New ImbueData()
    ''' <summary>
    ''' Creating this instance likewise empties the shared help command list until HelpData.Load
    ''' fills it.
    ''' </summary>
    Friend Shared chatHelp As New HelpData()

    ''' <summary>
    ''' Joins the names of the damage flags set in inType with "/", in the fixed order of bits 1
    ''' through 64. For example, 5 (1 + 4) gives "Slashing/Bludgeoning", while 0, or bits above 64
    ''' alone, give an empty string.
    ''' </summary>
    Friend Shared Function GetDamageTypes(ByVal inType As Integer) As String
        Dim ret As String = ""

        If (inType And 1) = 1 Then
            ret = "Slashing"
        End If
        If (inType And 2) = 2 Then
            ' A separator is added only after an earlier name, so the result never starts with
            ' "/".
            If ret <> "" Then ret = ret & "/"
            ret = ret & "Piercing"
        End If
        If (inType And 4) = 4 Then
            If ret <> "" Then ret = ret & "/"
            ret = ret & "Bludgeoning"
        End If
        If (inType And 8) = 8 Then
            If ret <> "" Then ret = ret & "/"
            ret = ret & "Cold"
        End If
        If (inType And 16) = 16 Then
            If ret <> "" Then ret = ret & "/"
            ret = ret & "Fire"
        End If
        If (inType And 32) = 32 Then
            If ret <> "" Then ret = ret & "/"
            ret = ret & "Acid"
        End If
        If (inType And 64) = 64 Then
            If ret <> "" Then ret = ret & "/"
            ret = ret & "Electric"
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Same flag walk as GetDamageTypes but with one-letter names, so 24 (8 + 16) gives "C/F".
    ''' ProcessTag uses it for ELEM when shortNames is set.
    ''' </summary>
    Friend Shared Function GetDamageTypesShort(ByVal inType As Integer) As String
        Dim ret As String = ""

        If (inType And 1) = 1 Then
            ret = "S"
        End If
        If (inType And 2) = 2 Then
            If ret <> "" Then ret = ret & "/"
            ret = ret & "P"
        End If
        If (inType And 4) = 4 Then
            If ret <> "" Then ret = ret & "/"
            ret = ret & "B"
        End If
        If (inType And 8) = 8 Then
            If ret <> "" Then ret = ret & "/"
            ret = ret & "C"
        End If
        If (inType And 16) = 16 Then
            If ret <> "" Then ret = ret & "/"
            ret = ret & "F"
        End If
        If (inType And 32) = 32 Then
            If ret <> "" Then ret = ret & "/"
            ret = ret & "A"
        End If
        If (inType And 64) = 64 Then
            If ret <> "" Then ret = ret & "/"
            ret = ret & "E"
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Names a single category value. Any value not listed, including a combination of flags such
    ''' as 3, comes back as its decimal number, "3".
    ''' </summary>
    Friend Shared Function GetCategoryName(ByVal inCategory As Long) As String
        Select Case inCategory
            Case 1
                Return "Melee"
            Case 2
                Return "Armor"
            Case 4
                Return "Cloth."
            Case 8
                Return "Jewel."
            Case 32
                Return "Food"
            Case 64
                Return "Pyreal"
            Case 128
                Return "Misc."
            Case 256
                Return "Missile"
            Case 512
                Return "Cont."
            Case 1024
                Return "Fletch"
            Case 2048
                Return "Gems"
            Case 4096
                Return "Comps."
            Case 8192
                Return "Paper"
            Case 16384
                Return "Keys"
            Case 32768
                Return "Magic"
            Case 131072
                Return "Lockable"
            Case 262144
                Return "Notes"
            Case 524288
                Return "Stones"
            Case 2097152
                Return "Plants"
            Case 4194304
                Return "B/Cook"
            Case 8388608
                Return "B/Alch."
            Case 16777216
                Return "B/Fletch"
            Case 33554432
                Return "Cooking"
            Case 67108864
                Return "Alchemy"
            Case 134217728
                Return "Fletch."
            Case 536870912
                Return "Ust"
            Case 1073741824
                Return "Tinkering"
        End Select

        Return inCategory.ToString
    End Function

    ''' <summary>
    ''' Fills a category template with the object's values. showActual and shortNames pass through
    ''' to ProcessTag, and oneLine turns {LF} tags into nothing instead of line feeds. Any exception
    ''' is traced, and the text built so far is still returned, trimmed.
    ''' </summary>
    Friend Shared Function GenerateDescription(ByRef inWO As Decal.Adapter.Wrappers.WorldObject, ByVal showActual As Boolean, ByVal oneLine As Boolean, ByVal shortNames As Boolean) As String
        Dim sTemplate As String = ""
        Dim ret As New System.Text.StringBuilder
        Try
            ' Templates exist only for categories 1, 2, 4, 8, 256 and 32768 (Melee, Armor, Cloth.,
            ' Jewel., Missile and Magic in GetCategoryName). Any other category leaves the
            ' template empty, so no tag is found and the result is an empty string.
            Select Case inWO.Category
                Case 1
                    sTemplate = "{Min} - {Max} {Elem} {Imbue} {Spd} {Att} {Def} {LF} {Mana} {Rate} {Lore} {Race} {Rank} {Skill} {LF} {Spells} {Value} {Mat} {Wrk} {TinkCnt}"
                Case 2
                    sTemplate = "{AL} {Prots} {LF} {Mana} {Rate} {Lore} {Race} {Rank} {Skill} {LF} {Imbue} {Spells} {Value} {Mat} {Wrk} {TinkCnt}"
                Case 4
                    sTemplate = "{Mana} {Rate} {Lore} {Race} {Rank} {Skill} {LF} {Spells} {LF} {Value} {Mat} {Wrk} {TinkCnt}"
                Case 8
                    sTemplate = "{Mana} {Rate} {Lore} {Race} {Rank} {Skill} {LF} {Imbue} {Spells} {LF} {Value} {Mat} {Wrk} {TinkCnt}"
                Case 256
                    sTemplate = "{DamMod} {Imbue} {Spd} {Att} {Def} {Range} {LF} {Mana} {Rate} {Lore} {Race} {Rank} {Skill} {LF} {Spells} {Value} {Mat} {Wrk} {TinkCnt}"
                Case 32768
                    sTemplate = "{Mana} {Elem} {Imbue} {Rate} {Lore} {Race} {Rank} {Skill} {LF} {Spells} {LF} {Value} {Mat} {Wrk} {TinkCnt}"
            End Select

            ' sPos marks the start of literal text not yet copied, ePos the last closing brace,
            ' and nPos the next opening brace.
            Dim sPos As Integer = 0
            Dim ePos As Integer = 0
            Dim sTag As String = ""
            Dim sLen As Integer = 0
            Dim nPos As Integer = sTemplate.IndexOf("{", sPos)
            While nPos <> -1
                ' Copies the literal text between the previous tag and this one, normally a single
                ' space.
                If sPos < nPos Then
                    ret.Append(sTemplate.Substring(sPos, nPos - sPos))
                End If

                ePos = sTemplate.IndexOf("}", nPos)
                If ePos > -1 Then
                    ' sPos moves past the closing brace and nPos past the opening one, so the
                    ' substring is the bare tag name. For "{Min} - {Max}", the first pass has nPos
                    ' 0 and ePos 4, giving sPos 5, sLen 3 and sTag "Min".
                    sPos = ePos + 1
                    nPos += 1
                    sLen = ePos - nPos
                    sTag = sTemplate.Substring(nPos, sLen)
                    ' In one-line mode, LF tags become empty and are never sent to ProcessTag.
                    If oneLine = True Then
                        If sTag = "LF" Then
                            sTag = ""
                        Else
                            sTag = ProcessTag(inWO, sTag, showActual, shortNames)
                        End If
                    ElseIf oneLine = False Then
                        sTag = ProcessTag(inWO, sTag, showActual, shortNames)
                    End If
                    ' When a tag yields nothing, the literal text after it is skipped by jumping
                    ' to the next opening brace, so a missing value leaves no stray separator.
                    ' With "{Min} - {Max}" and no Min, sPos goes from 5 to 8 and " - " is dropped.
                    If sTag.Length > 0 Then
                        ret.Append(sTag)
                    ElseIf sPos < sTemplate.Length Then
                        sPos = sTemplate.IndexOf("{", sPos)
                    End If
                Else
                    ' An opening brace with no closing brace ends the walk and leaves an error
                    ' marker in the text.
                    ret.Append("Error In Template")
                    nPos = -1
                End If

                ' Stops once the whole template is consumed, which happens right after the final
                ' tag, since each template above ends with a tag.
                If sPos >= sTemplate.Length Then Exit While
                nPos = sTemplate.IndexOf("{", sPos)
            End While

            ' Appends whatever follows the last closing brace; the templates above end with a tag,
            ' so this adds nothing for them.
            ePos += 1
            If ePos < sTemplate.Length Then
                ret.Append(sTemplate.Substring(ePos))
            End If

            ' Collapses runs of spaces in place. c is the last kept character and O the write
            ' index, and a space is dropped only when the kept character before it is also a
            ' space. Seeding c with "z" keeps a leading space for Trim to remove. For example, "a
            ' b" becomes "a b", and since line feeds are not spaces, spaces beside them remain.
            If ret.Length > 1 Then
                Dim i As Integer = 0
                Dim O As Integer = 0
                Dim c As Char = "z"c

                For i = 0 To ret.Length - 1
                    If ((c <> " "c) OrElse (ret.Chars(i) <> " "c)) Then
                        c = ret.Chars(i)
                        ret.Chars(O) = c
                        O += 1
                    End If
                Next
                ' Cuts off the characters left beyond the compacted text.
                ret.Length = O
            End If
        Catch ex As Exception
            ' Logged only when the settings' error level includes event errors.
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= DebugLevel.EventErrors, "Generate Description - " & ex.Message & ex.StackTrace)
        End Try

        ' Trim also strips line feeds left at either end by LF tags.
        Return ret.ToString.Trim()
    End Function

    ''' <summary>
    ''' Turns one tag name, matched case-insensitively, into text from the object. Each case tests
    ''' the property with Exists, which fills the local variable, and returns formatted text. A
    ''' missing property, an unknown tag, an unmapped value or any exception falls through to
    ''' String.Empty, which GenerateDescription treats as nothing to show.
    ''' </summary>
    Friend Shared Function ProcessTag(ByRef iWO As Decal.Adapter.Wrappers.WorldObject, ByVal inTag As String, ByVal showActual As Boolean, ByVal shortNames As Boolean) As String
        Try
            Select Case inTag.ToUpper
                Case "LF"
                    Return vbLf
                Case "NAME"
                    Return iWO.Name
                Case "BURDEN"
                    ' The escaped letters are literal, so a burden of 120 shows as "120bu".
                    Return iWO.Values(Decal.Adapter.Wrappers.LongValueKey.Burden).ToString("0\b\u")
                Case "MIN"
                    Dim iMax As Integer = 0
                    Dim dVar As Double
                    ' Minimum damage is MaxDamage times (1 - Variance): 20 and 0.33 give 13.4,
                    ' shown as 13.4 with showActual or rounded to 13 otherwise. The 0.0001 nudge
                    ' makes an exact half such as 12.5 round up to 13, since Convert.ToInt32
                    ' rounds halves to the even integer.
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.MaxDamage, iMax) Then
                        dVar = iWO.Values(Decal.Adapter.Wrappers.DoubleValueKey.Variance)
                        If showActual Then
                            Return Math.Round(iMax - (iMax * dVar), 2).ToString
                        Else
                            Return Convert.ToInt32(iMax - (iMax * dVar) + 0.0001).ToString
                        End If
                    End If
                Case "MAX"
                    Dim iMax As Integer = 0
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.MaxDamage, iMax) Then
                        Return iMax.ToString
                    End If
                Case "ATT"
                    Dim att As Double
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.AttackBonus, att) Then
                        ' The bonus is a multiplier: 1.05 minus 1, times 100, gives 5, shown as
                        ' "+5A". The three format sections cover positive, negative and zero, so
                        ' 0.97 shows "-3A" and a zero bonus gives a lone space that the space
                        ' collapsing absorbs.
                        att = att - 1.0!
                        att = att * 100.0!

                        If showActual Then
                            Return Math.Round(att, 2).ToString("+0A;-0A; ")
                        Else
                            Return Convert.ToInt32(att).ToString("+0A;-0A; ")
                        End If
                    End If
                Case "DEF"
                    Dim def As Double
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.MeleeDefenseBonus, def) Then
                        ' Same multiplier-to-percent conversion and sections as ATT, with a "D"
                        ' suffix.
                        def = def - 1.0!
                        def = def * 100.0!

                        If showActual Then
                            Return Math.Round(def, 2).ToString("+0D;-0D; ")
                        Else
                            Return Convert.ToInt32(def).ToString("+0D;-0D; ")
                        End If
                    End If
                Case "MSDEF"
                    Dim def As Double
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.MissileDBonus, def) Then
                        ' As DEF, with an "MS" suffix.
                        def = def - 1.0!
                        def = def * 100.0!

                        If showActual Then
                            Return Math.Round(def, 2).ToString("+0MS;-0MS; ")
                        Else
                            Return Convert.ToInt32(def).ToString("+0MS;-0MS; ")
                        End If
                    End If
                Case "MGDEF"
                    Dim def As Double
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.MagicDBonus, def) Then
                        ' As DEF, with an "MD" suffix.
                        def = def - 1.0!
                        def = def * 100.0!

                        If showActual Then
                            Return Math.Round(def, 2).ToString("+0MD;-0MD; ")
                        Else
                            Return Convert.ToInt32(def).ToString("+0MD;-0MD; ")
                        End If
                    End If
                Case "SPD"
                    Dim spd As Integer
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.WeapSpeed, spd) Then
                        ' A speed of 35 shows as "(35)", while zero or a negative value becomes a
                        ' single space.
                        Return spd.ToString("(0); ; ")
                    End If
                Case "MANA"
                    Dim man As Integer
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.MaximumMana, man) Then
                        ' A maximum of 1500 shows as "Mana 1500", and zero gives a single space.
                        Return man.ToString("\M\a\n\a 0;; ")
                    End If
                Case "RATE"
                    Dim rate As Double
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.ManaRateOfChange, rate) Then
                        ' The rate's magnitude is inverted into a one-in-N figure: -0.05 gives 20,
                        ' shown as "1/20", where the 1 and the slash are literal format
                        ' characters.
                        rate = 1.0 / Math.Abs(rate)
                        Return rate.ToString("1/0")
                    End If
                Case "LORE"
                    Dim attr As Integer
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.LoreRequirement, attr) Then
                        ' A requirement of 250 shows as "Diff 250", and zero gives a space.
                        Return attr.ToString("\D\i\f\f 0;; ")
                    End If
                Case "RACE"
                    Dim attr As Integer
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.Heritage, attr) Then
                        ' Heritage ids 0 to 4 have names; any other id returns nothing.
                        Select Case attr
                            Case 0
                                Return "Unknown"
                            Case 1
                                Return "Aluvian"
                            Case 2
                                Return "Gharu'ndim"
                            Case 3
                                Return "Sho"
                            Case 4
                                Return "Viamontian"
                        End Select
                    End If
                Case "RANK"
                    Dim attr As Integer
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.RankRequirement, attr) Then
                        ' Only a positive rank shows, as "R" followed by the number, e.g. "R3".
                        If attr > 0 Then
                            Return attr.ToString("\R0;; ")
                        End If
                    End If
                Case "SKILL"
                    Dim attr As Integer
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.ActivationReqSkillID, attr) Then
                        Dim ret As String = ""
                        ' With the table available the skill's name is used, otherwise "S:" and
                        ' its id. The skill level is appended when present, so id 44 at level 300
                        ' without the table reads "S:44 300".
                        If DataAvailable = True Then
                            If shortNames = True Then
                                ret = tableSkills.GetById(attr).Name
                            Else
                                ret = tableSkills.GetById(attr).Name
                            End If
                        Else
                            ret = "S:" & attr.ToString
                        End If
                        If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.SkillLevelReq, attr) Then
                            ret = ret & attr.ToString(" 0")
                        End If

                        Return ret
                    End If
                Case "SPELLS"
                    Dim iCnt As Integer = 0
                    ' Lists the object's spells in index order, comma-separated, as names from the
                    ' spell table or as raw ids without it, e.g. "1234, 5678". A count of 0 gives
                    ' an empty string.
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.SpellCount, iCnt) Then
                        Dim val As New System.Text.StringBuilder()
                        Dim sVal As String
                        Dim i As Integer = 0
                        If DataAvailable = True Then
                            If shortNames = True Then
                                sVal = ""
                                For i = 0 To iCnt - 1
                                    sVal = tableSpells.GetById(iWO.Spell(i)).Name
                                    val.Append(If(i = 0, "", ", ") & sVal)
                                Next
                            Else
                                For i = 0 To iCnt - 1
                                    val.Append(If(i = 0, "", ", ") & tableSpells.GetById(iWO.Spell(i)).Name)
                                Next
                            End If
                        Else
                            For i = 0 To iCnt - 1
                                val.Append(If(i = 0, "", ", ") & iWO.Spell(i).ToString)
                            Next
                        End If

                        Return val.ToString
                    End If
                Case "RANGE"
                    Dim attr As Double = 0.0!
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.Range, attr) Then
                        ' A range of 12.5 shows as "Range 12.50", and zero or a negative value
                        ' gives a space.
                        Return attr.ToString("\R\a\n\g\e 0.00; ; ")
                    End If
                Case "DAMMOD"
                    Dim attr As Double = 0.0!
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.DamageBonus, attr) Then
                        ' The multiplier minus 1 is a fraction that the % format multiplies by
                        ' 100: 1.25 becomes 0.25, shown as "+25%", or "+25.00%" with showActual.
                        attr = attr - 1.0!
                        If showActual Then
                            Return Math.Round(attr, 2).ToString("+0.00%;-0.00%; ")
                        Else
                            Return attr.ToString("+0%;-0%; ")
                        End If
                    End If
                Case "VALUE"
                    Dim iVal As Integer = 0
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.Value, iVal) Then
                        ' A value of 5000 shows as "5000p".
                        Return iVal.ToString("0\p")
                    End If
                Case "AL"
                    Dim iAL As Integer = 0
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.ArmorLevel, iAL) Then
                        ' An armor level of 450 shows as "AL 450".
                        Return iAL.ToString("\A\L 0")
                    End If
                Case "PROTS"
                    Dim attr As Double = 0.0!
                    ' Each protection multiplier, in the order slash, pierce, bludgeon, cold,
                    ' fire, acid, lightning, is multiplied by the armor level when that level is
                    ' nonzero, so 1.2 at AL 200 shows 240. With AL 0, the multiplier itself shows
                    ' to two decimals. Every value after slash is prefixed with "/", and the
                    ' parentheses are added even when no protection exists.
                    Dim attLong As Integer = iWO.Values(Decal.Adapter.Wrappers.LongValueKey.ArmorLevel, 0)
                    Dim sVal As String = "("
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.SlashProt, attr) Then
                        If attLong <> 0 Then
                            attr = attr * attLong
                            sVal &= attr.ToString("#0")
                        Else
                            sVal &= attr.ToString("0.00")
                        End If
                    End If
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.PierceProt, attr) Then
                        If attLong <> 0 Then
                            attr = attr * attLong
                            sVal &= "/" & attr.ToString("#0")
                        Else
                            sVal &= "/" & attr.ToString("0.00")
                        End If
                    End If
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.BludgeonProt, attr) Then
                        If attLong <> 0 Then
                            attr = attr * attLong
                            sVal &= "/" & attr.ToString("#0")
                        Else
                            sVal &= "/" & attr.ToString("0.00")
                        End If
                    End If
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.ColdProt, attr) Then
                        If attLong <> 0 Then
                            attr = attr * attLong
                            sVal &= "/" & attr.ToString("0")
                        Else
                            sVal &= "/" & attr.ToString("0.00")
                        End If
                    End If
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.FireProt, attr) Then
                        If attLong <> 0 Then
                            attr = attr * attLong
                            sVal &= "/" & attr.ToString("#0")
                        Else
                            sVal &= "/" & attr.ToString("0.00")
                        End If
                    End If
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.AcidProt, attr) Then
                        If attLong <> 0 Then
                            attr = attr * attLong
                            sVal &= "/" & attr.ToString("#0")
                        Else
                            sVal &= "/" & attr.ToString("0.00")
                        End If
                    End If
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.LightningProt, attr) Then
                        If attLong <> 0 Then
                            attr = attr * attLong
                            sVal &= "/" & attr.ToString("#0")
                        Else
                            sVal &= "/" & attr.ToString("0.00")
                        End If
                    End If
                    Return sVal & ")"
                Case "ELEM"
                    Dim iDam As Integer = 0
                    ' Damage flags become full or one-letter names through GetDamageTypes or
                    ' GetDamageTypesShort.
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.DamageType, iDam) Then
                        If shortNames Then
                            Return GetDamageTypesShort(iDam)
                        Else
                            Return GetDamageTypes(iDam)
                        End If
                    End If
                Case "MAT"
                    Dim attr As Integer = 0
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.Material, attr) Then
                        ' The material id is looked up by id in the shared material table.
                        Return tableMaterials.GetById(attr).Name
                    End If
                Case "WRK"
                    Dim wrk As Double = 0.0!
                    If iWO.Exists(Decal.Adapter.Wrappers.DoubleValueKey.SalvageWorkmanship, wrk) Then
                        ' Workmanship 7.25 shows as "(7.25)", and 7 shows as "(7.0)".
                        Return wrk.ToString("(0.0#)")
                    End If
                Case "WRKT"
                    Dim attr As Integer = 0
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.Workmanship, attr) Then
                        Return attr.ToString
                    End If
                Case "WRKD"
                    Dim attr As Integer = 0
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.NumberItemsSalvagedFrom, attr) Then
                        Return attr.ToString
                    End If
                Case "WLDSK"
                    Dim attr1 As Integer = 0
                    Dim attr2 As Integer = 0
                    ' Names what a wield requirement is measured against, while WLDAM gives its
                    ' amount. Type 7 with attribute 1 gives "Level" or "Lvl", and type 2 gives the
                    ' skill named by WieldReqAttribute, or its id without the table. Other types
                    ' return nothing.
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.WieldReqValue, attr1) Then
                        Select Case iWO.Values(Decal.Adapter.Wrappers.LongValueKey.WieldReqType)
                            Case 7
                                Select Case iWO.Values(Decal.Adapter.Wrappers.LongValueKey.WieldReqAttribute)
                                    Case 1
                                        If shortNames Then
                                            Return "Lvl"
                                        Else
                                            Return "Level"
                                        End If
                                End Select
                            Case 2
                                attr2 = iWO.Values(Decal.Adapter.Wrappers.LongValueKey.WieldReqAttribute)
                                If DataAvailable = True Then
                                    If shortNames = True Then
                                        Return tableSkills.GetById(attr2).Name
                                    Else
                                        Return tableSkills.GetById(attr2).Name
                                    End If
                                Else
                                    Return attr2.ToString
                                End If
                        End Select
                    End If
                Case "WLDAM"
                    Dim attr As Integer = 0
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.WieldReqValue, attr) Then
                        Return attr.ToString
                    End If
                Case "IMBUE"
                    Dim val As Integer = 0
                    ' The imbue id is looked up in the ImbueData list. An unknown id makes GetByID
                    ' return Nothing, the member access then throws, and the catch below leaves
                    ' the tag empty.
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.Imbued, val) Then
                        If shortNames Then
                            Return tableImbues.GetByID(val).NameShort
                        Else
                            Return tableImbues.GetByID(val).Name
                        End If
                    End If
                Case "TINKCNT"
                    Dim val As Integer = 0
                    If iWO.Exists(Decal.Adapter.Wrappers.LongValueKey.NumberTimesTinkered, val) Then
                        ' Shown whenever the property exists, so a stored 0 still reads "Tinks:
                        ' 0".
                        Return String.Format("Tinks: {0}", val)
                    End If
            End Select
        Catch ex As Exception
            ' Logged only at the event-errors level or above; the method then returns an empty
            ' string.
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= DebugLevel.EventErrors, "Process Tag - " & ex.Message & ex.StackTrace)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Private, so no instance is created; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
