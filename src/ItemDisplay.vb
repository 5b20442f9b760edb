' Builds an in-memory XML record of game items and shows one item's record as text rows in a Decal
' list control. AddToXml reads a WorldObject's properties into a new Item element under the Items
' root of the shared xmlItems document. SearchXML copies matching Item elements from a saved XML
' file into that same document. DisplayItem finds an Item by its GUID attribute and writes its
' lines into the shared listDisplay through AddString. ClearXML must run first so the Items root
' exists, SetupInventory then stamps that root, and listDisplay must be assigned before anything
' is displayed.
Imports Decal.Adapter.Wrappers


Friend NotInheritable Class ItemDisplay
    ''' <summary>
    ''' The list control that DisplayItem and AddString write into. It is never assigned here, so it
    ''' must be set before either method is called.
    ''' </summary>
    Friend Shared listDisplay As Decal.Adapter.Wrappers.ListWrapper
    ''' <summary>
    ''' The single document that every method shares. Its root is an Items element, and each child
    ''' Item element carries its data as attributes, plus an optional Spells child element.
    ''' </summary>
    Friend Shared xmlItems As New System.Xml.XmlDocument

    ''' <summary>
    ''' The constructor is private and every member is Shared, so the class is used only through its
    ''' static methods and state.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Resets xmlItems to an empty Items root. If the field was set to Nothing, a new document is
    ''' created first.
    ''' </summary>
    Friend Shared Sub ClearXML()
        If xmlItems Is Nothing Then
            xmlItems = New System.Xml.XmlDocument
        End If
        ' An XmlDocument may hold only one document element. Clearing everything first is what
        ' lets a fresh Items element be appended without an exception.
        xmlItems.RemoveAll()
        Dim itemsNode As System.Xml.XmlNode = xmlItems.CreateNode(System.Xml.XmlNodeType.Element, "Items", String.Empty)
        xmlItems.AppendChild(itemsNode)
        itemsNode = Nothing
    End Sub

    ''' <summary>
    ''' Writes Server, PlayerName, MonarchGUID, MonarchName and Type as attributes on the Items
    ''' root. If ClearXML has not created a root, the method does nothing. SetNamedItem replaces an
    ''' attribute that already has the same name, so a second call overwrites the first call's
    ''' values.
    ''' </summary>
    Friend Shared Sub SetupInventory(ByVal monarchGUID As Long, ByVal monarchName As String, ByVal inType As String)
        Dim itemsNode As System.Xml.XmlNode = xmlItems.DocumentElement
        If itemsNode IsNot Nothing Then
            Dim xmlAttrib As System.Xml.XmlAttribute
            xmlAttrib = xmlItems.CreateAttribute("Server")
            xmlAttrib.InnerText = impGlobals.curServer
            itemsNode.Attributes.SetNamedItem(xmlAttrib)

            xmlAttrib = xmlItems.CreateAttribute("PlayerName")
            xmlAttrib.InnerText = impGlobals.curPlayer
            itemsNode.Attributes.SetNamedItem(xmlAttrib)

            xmlAttrib = xmlItems.CreateAttribute("MonarchGUID")
            xmlAttrib.InnerText = monarchGUID.ToString
            itemsNode.Attributes.SetNamedItem(xmlAttrib)

            xmlAttrib = xmlItems.CreateAttribute("MonarchName")
            xmlAttrib.InnerText = monarchName
            itemsNode.Attributes.SetNamedItem(xmlAttrib)

            xmlAttrib = xmlItems.CreateAttribute("Type")
            xmlAttrib.InnerText = inType
            itemsNode.Attributes.SetNamedItem(xmlAttrib)

            xmlAttrib = Nothing
            itemsNode = Nothing
        End If
    End Sub

    'Overload for adding to XML
    Friend Shared Sub AddToXml(ByRef inWo As Decal.Adapter.Wrappers.WorldObject)
        ' Passes an empty owner name and pack number 99. AddToXml reads those two values as "use
        ' the current player" and "write no Container attribute".
        AddToXml(inWo, "", 99)
    End Sub
    ''' <summary>
    ''' Turns one WorldObject into an Item element. Fixed attributes are always written. Each
    ''' optional attribute is written only when Exists finds its key, and it reads the value that
    ''' Exists leaves in the reused intVal, dblVal or desc variables. Any exception is logged, not
    ''' rethrown. If the exception comes before the element is appended, nothing is added. If it
    ''' comes later, a partly built item, possibly with a partial Spells list, stays in the
    ''' document.
    ''' </summary>
    Friend Shared Sub AddToXml(ByRef inWO As Decal.Adapter.Wrappers.WorldObject, ByVal ownersName As String, ByVal packNumber As Short)
        Try
            Dim xmlAttrib As System.Xml.XmlAttribute
            Dim itemsNode As System.Xml.XmlNode = xmlItems.DocumentElement
            Dim intVal As Integer = 0
            Dim dblVal As Double = 0
            Dim desc As String = ""

            ' Recreates the Items root if the document has none, so items can be added even when
            ' ClearXML was never called. SetupInventory still needs ClearXML.
            If itemsNode Is Nothing Then
                itemsNode = xmlItems.CreateNode(System.Xml.XmlNodeType.Element, "Items", String.Empty)
                xmlItems.AppendChild(itemsNode)
            End If

            With inWO
                ' Objects whose class equals the cast value 10 are skipped entirely and produce no
                ' Item element.
                If .ObjectClass <> CType(10, ObjectClass) Then
                    Dim itemNode As System.Xml.XmlElement

                    itemNode = xmlItems.CreateElement("Item", String.Empty)

                    xmlAttrib = xmlItems.CreateAttribute("ItemName")
                    xmlAttrib.InnerText = .Values(StringValueKey.Name)
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    xmlAttrib = xmlItems.CreateAttribute("GUID")
                    xmlAttrib.InnerText = .Id.ToString
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    xmlAttrib = xmlItems.CreateAttribute("ItemCategory")
                    ' ItemCategory holds the readable name from impDescriptions, and
                    ' ItemCategoryID holds the raw number. Both come from the same Category value.
                    xmlAttrib.InnerText = impDescriptions.GetCategoryName(.Category)
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    xmlAttrib = xmlItems.CreateAttribute("ItemCategoryID")
                    xmlAttrib.InnerText = .Category.ToString
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    xmlAttrib = xmlItems.CreateAttribute("ItemType")
                    xmlAttrib.InnerText = .Values(CType(218103808, LongValueKey)).ToString
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    xmlAttrib = xmlItems.CreateAttribute("Icon")
                    xmlAttrib.InnerText = .Values(LongValueKey.Icon).ToString
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    If .Exists(CType(218103849, LongValueKey), intVal) Then 'IconOverlay
                        xmlAttrib = xmlItems.CreateAttribute("IconOverlay")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    If .Exists(CType(218103850, LongValueKey), intVal) Then 'IconUnderlay
                        xmlAttrib = xmlItems.CreateAttribute("IconUnderlay")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    xmlAttrib = xmlItems.CreateAttribute("Owner")
                    ' An empty ownersName, which the one-argument overload passes, falls back to
                    ' the current player's name.
                    If ownersName.Length > 0 Then
                        xmlAttrib.InnerText = ownersName
                    Else
                        xmlAttrib.InnerText = impGlobals.curPlayer
                    End If
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    ' 99 is a sentinel for "no pack". With it, no Container attribute is written,
                    ' so DisplayItem shows a location line only when the item is equipped.
                    If packNumber <> 99 Then
                        xmlAttrib = xmlItems.CreateAttribute("Container")
                        xmlAttrib.InnerText = packNumber.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    xmlAttrib = xmlItems.CreateAttribute("ContainerSlot")
                    xmlAttrib.InnerText = .Values(CType(218103817, LongValueKey)).ToString
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    'Burden
                    xmlAttrib = xmlItems.CreateAttribute("Burden")
                    xmlAttrib.InnerText = .Values(LongValueKey.Burden).ToString
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    'Value
                    xmlAttrib = xmlItems.CreateAttribute("Value")
                    xmlAttrib.InnerText = .Values(LongValueKey.Value).ToString
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    'Item Description
                    desc = .Values(CType(16, StringValueKey)) 'Full Description
                    If desc.Length = 0 Then
                        desc = .Values(CType(15, StringValueKey)) 'Plain Description
                    End If
                    xmlAttrib = xmlItems.CreateAttribute("Description")
                    xmlAttrib.InnerText = desc
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    'Wear Coverage
                    xmlAttrib = xmlItems.CreateAttribute("Coverage")
                    xmlAttrib.InnerText = .Values(CType(218103821, LongValueKey)).ToString
                    itemNode.Attributes.SetNamedItem(xmlAttrib)

                    'Rare #
                    If .Exists(CType(17, LongValueKey), intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("RareID")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Material 
                    If .Exists(LongValueKey.Material, intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("MaterialID")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)

                        xmlAttrib = xmlItems.CreateAttribute("MaterialName")
                        ' Without the tables the name is left empty, as ReqSkillName is.
                        If impDescriptions.DataAvailable Then
                            xmlAttrib.InnerText = impDescriptions.tableMaterials.GetById(intVal).Name
                        End If
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Work
                    If .Exists(LongValueKey.Workmanship, intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("Workmanship")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Work Divisor
                    If .Exists(LongValueKey.NumberItemsSalvagedFrom, intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("WorkmanshipDivisor")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Work Total
                    If .Exists(DoubleValueKey.SalvageWorkmanship, dblVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("WorkmanshipTotal")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Imbue
                    If .Exists(LongValueKey.Imbued, intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("Imbue")
                        ' A key the imbue list lacks leaves the text empty.
                        xmlAttrib.InnerText = impDescriptions.tableImbues.GetByID(intVal)?.NameShort
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Uses 
                    If .Exists(CType(92, LongValueKey), intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("Uses")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'UsesMax 
                    If .Exists(CType(91, LongValueKey), intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("UsesMax")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Keys
                    If .Exists(CType(193, LongValueKey), intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("KeyCount")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Stack count
                    If .Exists(CType(218103814, LongValueKey), intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("Stack")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'max stack count
                    If .Exists(CType(218103815, LongValueKey), intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("StackMax")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Armour Level 
                    If .Exists(LongValueKey.ArmorLevel, intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("ArmourLevel")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    'Protections
                    'Protections are added as seperated Attributes to prevent problems if Coverage changes in the future.
                    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

                    'Slashing
                    If .Exists(DoubleValueKey.SlashProt, dblVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("ProtSlashing")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If
                    'Piercing
                    If .Exists(DoubleValueKey.PierceProt, dblVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("ProtPiercing")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If
                    'Bludgeoning
                    If .Exists(DoubleValueKey.BludgeonProt, dblVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("ProtBludgeon")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If
                    'Fire
                    If .Exists(DoubleValueKey.FireProt, dblVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("ProtFire")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If
                    'Cold
                    If .Exists(DoubleValueKey.ColdProt, dblVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("ProtCold")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If
                    'Acid
                    If .Exists(DoubleValueKey.AcidProt, dblVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("ProtAcid")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If
                    'Electrical
                    If .Exists(DoubleValueKey.LightningProt, dblVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("ProtElectrical")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If


                    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    'Weapon Data
                    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    'Speed
                    If .Exists(LongValueKey.WeapSpeed, intVal) AndAlso intVal > -1 Then
                        xmlAttrib = xmlItems.CreateAttribute("WeaponSpeed")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If
                    'Weapon Damage
                    If .Exists(LongValueKey.MaxDamage, intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("WeaponDamage")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    If .Exists(DoubleValueKey.Variance, dblVal) Then ' WeaponDamageRange
                        xmlAttrib = xmlItems.CreateAttribute("WeaponDamageRange")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    If .Exists(DoubleValueKey.DamageBonus, dblVal) Then ' WeaponDamageBonus
                        xmlAttrib = xmlItems.CreateAttribute("WeaponDamageBonus")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    ' The damage type is stored twice: once as the raw number and once as
                    ' impDescriptions' short text for that number. DisplayItem reads only the
                    ' numeric form.
                    If .Exists(LongValueKey.DamageType, intVal) Then ' WeaponDamageType
                        xmlAttrib = xmlItems.CreateAttribute("WeaponDamageType")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                        xmlAttrib = xmlItems.CreateAttribute("WeaponDamageTypes")
                        xmlAttrib.InnerText = impDescriptions.GetDamageTypesShort(intVal)
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    If .Exists(DoubleValueKey.AttackBonus, dblVal) Then ' WeaponAttackMod
                        xmlAttrib = xmlItems.CreateAttribute("WeaponAttackMod")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    If .Exists(DoubleValueKey.MeleeDefenseBonus, dblVal) Then 'WeaponDefMod "29"
                        xmlAttrib = xmlItems.CreateAttribute("WeaponMeleeDefMod")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    If .Exists(DoubleValueKey.MissileDBonus, dblVal) Then ' WeaponMissleDefMod
                        xmlAttrib = xmlItems.CreateAttribute("WeaponMissleDefMod")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    If .Exists(DoubleValueKey.MagicDBonus, dblVal) Then ' WeaponMagicDefMod
                        xmlAttrib = xmlItems.CreateAttribute("WeaponMagicDefMod")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    If .Exists(CType(204, LongValueKey), intVal) Then 'WeaponElementalBonus
                        xmlAttrib = xmlItems.CreateAttribute("WeaponElementalBonus")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    If .Exists(CType(152, DoubleValueKey), dblVal) Then ' WeaponElementalVsMonster
                        xmlAttrib = xmlItems.CreateAttribute("WeaponElementalVsMonster")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    If .Exists(CType(45, LongValueKey), intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("WandElementalType")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Slayer - Normalize adds spaces to creature names with underscores
                    If .Exists(CType(166, LongValueKey), intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("Slayer")
                        Dim slayerName As String = ""
                        If impDescriptions.DataAvailable Then slayerName = impDescriptions.tableSpecies.GetById(intVal).Name.Replace("_", " ")
                        xmlAttrib.InnerText = slayerName
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Range
                    If .Exists(DoubleValueKey.Range, dblVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("Range")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Spellcraft
                    If .Exists(CType(106, LongValueKey), intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("Spellcraft")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    If .Exists(LongValueKey.LoreRequirement, intVal) Then 'ReqLoreLevel
                        If intVal > 0 Then 'some items have a strange value here
                            xmlAttrib = xmlItems.CreateAttribute("ReqLore")
                            xmlAttrib.InnerText = intVal.ToString
                            itemNode.Attributes.SetNamedItem(xmlAttrib)
                        End If
                    End If

                    ' Only rank requirements above zero are stored, so DisplayItem never shows a
                    ' zero "Rank:" line.
                    If .Exists(LongValueKey.RankRequirement, intVal) Then
                        If intVal > 0 Then
                            xmlAttrib = xmlItems.CreateAttribute("ReqRank")
                            xmlAttrib.InnerText = intVal.ToString
                            itemNode.Attributes.SetNamedItem(xmlAttrib)
                        End If
                    End If

                    ' ReqSkill and ReqSkillName are always written as a pair. The name stays empty
                    ' when the description tables are not loaded, so DisplayItem can still print
                    ' "Skill:" with no name after it.
                    If .Exists(LongValueKey.ActivationReqSkillID, intVal) Then
                        'ReqSkill
                        xmlAttrib = xmlItems.CreateAttribute("ReqSkill")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                        'ReqSkillName
                        xmlAttrib = xmlItems.CreateAttribute("ReqSkillName")
                        If impDescriptions.DataAvailable Then
                            xmlAttrib.InnerText = impDescriptions.tableSkills.GetById(intVal).Name
                        End If
                        itemNode.Attributes.SetNamedItem(xmlAttrib)

                    End If

                    ' A skill level of zero or less is dropped. DisplayItem then shows the skill
                    ' name without the bracketed level.
                    If .Exists(LongValueKey.SkillLevelReq, intVal) Then
                        If intVal > 0 Then
                            xmlAttrib = xmlItems.CreateAttribute("ReqSkillLevel")
                            xmlAttrib.InnerText = intVal.ToString
                            itemNode.Attributes.SetNamedItem(xmlAttrib)
                        End If
                    End If

                    If .Exists(LongValueKey.Heritage, intVal) Then
                        'ReqRace
                        xmlAttrib = xmlItems.CreateAttribute("ReqRace")
                        ' Values 1 to 4 map to fixed race names. Any other heritage value is
                        ' stored as its number in text form, so ReqRace is never empty once the
                        ' key exists.
                        Select Case intVal
                            Case 1 '(1 for Aluvian, 2 for Gharu'ndim, 3 for Sho, 4 for Viamontian).
                                desc = "Aluvain"
                            Case 2
                                desc = "Gharu'ndim"
                            Case 3
                                desc = "Sho"
                            Case 4
                                desc = "Viamontian"
                            Case Else
                                desc = intVal.ToString
                        End Select
                        xmlAttrib.InnerText = desc
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    ' The wield type and attribute are read with Values, not Exists. They are
                    ' written whenever the wield value exists, even if their own keys are missing.
                    If .Exists(LongValueKey.WieldReqValue, intVal) Then
                        Dim reqType As Integer = .Values(LongValueKey.WieldReqType)

                        'Wield Req Type
                        xmlAttrib = xmlItems.CreateAttribute("WieldReqType")
                        xmlAttrib.InnerText = reqType.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)

                        Dim reqAttrib As Integer = .Values(LongValueKey.WieldReqAttribute)

                        'Wield Req Attrib
                        xmlAttrib = xmlItems.CreateAttribute("WieldReqAttribute")
                        xmlAttrib.InnerText = reqAttrib.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)

                        'Wield Req Name
                        desc = ""

                        'ReqType : 0 none, 2 for trained skill, 3 for specialized skill, 6 for stat amount, and 7 for level

                        Select Case reqType
                            Case 2
                                If impDescriptions.DataAvailable Then
                                    desc = impDescriptions.tableSkills.GetById(reqAttrib).Name
                                End If
                            Case 7
                                If reqAttrib = 1 Then desc = "Level"
                        End Select

                        xmlAttrib = xmlItems.CreateAttribute("WieldReqName")
                        xmlAttrib.InnerText = desc
                        itemNode.Attributes.SetNamedItem(xmlAttrib)


                        'Wield Req Amount
                        xmlAttrib = xmlItems.CreateAttribute("WieldReqAmount")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Enchantments
                    'Mana
                    If .Exists(CType(107, LongValueKey), intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("Mana")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If
                    'ManaMax
                    If .Exists(LongValueKey.MaximumMana, intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("ManaMax")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'ManaRate
                    If .Exists(DoubleValueKey.ManaRateOfChange, dblVal) Then
                        ' The rate of change is per second, and its reciprocal gives seconds per
                        ' mana point. For example, -0.05 becomes 1 / 0.05 = 20, which is stored as
                        ' "20" after rounding and later shown as "1/20sec.".
                        dblVal = 1 / Math.Abs(dblVal)
                        xmlAttrib = xmlItems.CreateAttribute("ManaRate")
                        xmlAttrib.InnerText = Math.Round(dblVal, 0).ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'ManaCMod 
                    If .Exists(CType(144, DoubleValueKey), dblVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("ManaCMod")
                        xmlAttrib.InnerText = dblVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Inscription
                    If .Exists(CType(7, StringValueKey), desc) Then 'Inscription 
                        xmlAttrib = xmlItems.CreateAttribute("Inscription")
                        xmlAttrib.InnerText = desc
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Inscription - Will have something if inscribed.
                    If .Exists(CType(8, StringValueKey), desc) Then 'InscriptionAuthor
                        xmlAttrib = xmlItems.CreateAttribute("InscriptionAuthor")
                        xmlAttrib.InnerText = desc
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Creator name
                    If .Exists(CType(25, StringValueKey), desc) Then
                        xmlAttrib = xmlItems.CreateAttribute("Creator")
                        xmlAttrib.InnerText = desc
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Last tinkerers name
                    If .Exists(CType(39, StringValueKey), desc) Then
                        xmlAttrib = xmlItems.CreateAttribute("LastTinkerer")
                        xmlAttrib.InnerText = desc
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Imbuers name
                    If .Exists(CType(40, StringValueKey), desc) Then
                        xmlAttrib = xmlItems.CreateAttribute("ImbuedBy")
                        xmlAttrib.InnerText = desc
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    'Num Time Ttinkered
                    If .Exists(LongValueKey.NumberTimesTinkered, intVal) Then
                        xmlAttrib = xmlItems.CreateAttribute("TinkerCount")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)
                    End If

                    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    'Spells
                    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    Dim lScrollSpell As Integer = 0

                    If .Exists(CType(218103816, LongValueKey), intVal) Then
                        'AssociatedSpell
                        xmlAttrib = xmlItems.CreateAttribute("AssociatedSpell")
                        xmlAttrib.InnerText = intVal.ToString
                        itemNode.Attributes.SetNamedItem(xmlAttrib)

                        ' For scrolls, the associated spell is also remembered for the Spells
                        ' list, and its school name goes into ScrollSchool.
                        If .Category = 8192 Then 'It's a scroll
                            lScrollSpell = intVal

                            If impDescriptions.DataAvailable Then
                                desc = impDescriptions.tableSpells.GetById(intVal).School.Name
                            End If

                            xmlAttrib = xmlItems.CreateAttribute("ScrollSchool")
                            xmlAttrib.InnerText = desc
                            itemNode.Attributes.SetNamedItem(xmlAttrib)
                        End If
                    End If

                    ' The element is attached to the document before its Spells child is built.
                    ' Children appended to itemNode afterwards still appear in the document,
                    ' because itemNode is the same node object.
                    itemsNode.AppendChild(itemNode)
                    ' intVal is reused here to hold the number of spells, which sets how many
                    ' indexes the spell loop reads.
                    intVal = .Values(LongValueKey.SpellCount)

                    ' A Spells element exists only when the item has spells or a scroll spell.
                    ' DisplayItem uses its presence to decide whether to show any magic data at
                    ' all.
                    If (intVal > 0) OrElse (lScrollSpell <> 0) Then 'Has Spells, Add spell node. Spells are just options, add spells node only if needed.
                        Dim spellsNode As System.Xml.XmlElement
                        Dim spellNode As System.Xml.XmlElement
                        Dim lindex As Integer

                        spellsNode = xmlItems.CreateElement("Spells", String.Empty)
                        itemNode.AppendChild(spellsNode)

                        ' The scroll's spell is added first, so in the display it comes before the
                        ' item's own spells.
                        If lScrollSpell <> 0 Then
                            spellNode = xmlItems.CreateElement("Spell", String.Empty)
                            spellNode.SetAttribute("ID", lScrollSpell.ToString)

                            If impDescriptions.DataAvailable Then
                                spellNode.InnerText = impDescriptions.tableSpells.GetById(lScrollSpell).Name
                            End If

                            spellsNode.AppendChild(spellNode)
                        End If

                        If intVal > 0 Then
                            ' Indexes run from 0 to SpellCount - 1. For example, a count of 3 adds
                            ' Spell elements for indexes 0, 1 and 2, each with its ID and, when
                            ' the tables are loaded, its name as the text.
                            For lindex = 0 To intVal - 1
                                spellNode = xmlItems.CreateElement("Spell", String.Empty)
                                spellNode.SetAttribute("ID", .Spell(lindex).ToString)

                                If impDescriptions.DataAvailable Then
                                    spellNode.InnerText = impDescriptions.tableSpells.GetById(.Spell(lindex)).Name
                                End If

                                spellsNode.AppendChild(spellNode)
                            Next lindex
                        End If
                    End If
                End If
            End With

        Catch ex As Exception
            ' The error is traced only when the configured level is Error or higher, and it is not
            ' rethrown, so callers cannot tell that the item was skipped.
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "AddtoXml - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the list, then writes one row per line of text for the Item whose GUID equals itemId,
    ''' in a fixed order: name and icon, owner, value and burden, location, weapon, armour, magic,
    ''' wield, tinkering, creator and inscription. Missing optional attributes just drop their line.
    ''' A missing required attribute such as Value or Burden throws, which is logged and leaves the
    ''' rows written so far.
    ''' </summary>
    Friend Shared Sub DisplayItem(ByVal itemId As Integer)
        Try
            Dim tmpString As String = ""

            Dim itemNode As System.Xml.XmlNode
            ' Matches by the GUID attribute in text form. AddToXml does not check for duplicates,
            ' so if the same item was added twice, SelectSingleNode returns the first one in
            ' document order.
            itemNode = xmlItems.SelectSingleNode("//Items/Item[@GUID=""" & itemId.ToString & """]")

            If itemNode Is Nothing Then
                ' A missing item is traced only at Verbose level, and the list is cleared so no
                ' stale item stays on screen.
                Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Display Item - Missing")
                listDisplay.Clear()
                Exit Sub
            End If

            listDisplay.Clear()
            Dim itemAtt As System.Xml.XmlAttributeCollection = itemNode.Attributes

            ' Begin writing Data
            AddString(itemAtt.GetNamedItem("ItemName").InnerText)
            ' The first AddString after Clear created row 0. That is why the icon can be written
            ' into row 0, column 0. The stored Icon number is shifted by a fixed constant before
            ' being set as the cell's value.
            listDisplay.Item(0).Item(0).Item(1) = Val(itemAtt.GetNamedItem("Icon").InnerText) + 100663296

            If itemAtt.GetNamedItem("Owner") IsNot Nothing Then
                tmpString = "Owner: " & itemAtt.GetNamedItem("Owner").InnerText
                AddString(tmpString)
            End If

            'Stack
            tmpString = ""
            ' A stack line is shown only when the maximum stack size is greater than 1, so single
            ' items show no "Stack: 1 of 1".
            If (itemAtt.GetNamedItem("Stack") IsNot Nothing) And (itemAtt.GetNamedItem("StackMax") IsNot Nothing) Then
                If Val(itemAtt.GetNamedItem("StackMax").InnerText) > 1 Then
                    tmpString = "   Stack: " & itemAtt.GetNamedItem("Stack").InnerText & " of " & itemAtt.GetNamedItem("StackMax").InnerText
                End If
            End If
            'Uses
            If (itemAtt.GetNamedItem("Uses") IsNot Nothing) And (itemAtt.GetNamedItem("UsesMax") IsNot Nothing) Then
                ' The uses text is appended after any stack text. Both end up on the same line as
                ' Value and Burden.
                tmpString = tmpString & "   Uses: " & itemAtt.GetNamedItem("Uses").InnerText & " of " & itemAtt.GetNamedItem("UsesMax").InnerText
            End If

            ' Value and Burden are read without checks. AddToXml always writes them, but an Item
            ' node without them throws here.
            tmpString = "Value: " & itemAtt.GetNamedItem("Value").InnerText & "   Burden: " & itemAtt.GetNamedItem("Burden").InnerText & tmpString
            AddString(tmpString)

            'Keys
            If itemAtt.GetNamedItem("KeyCount") IsNot Nothing Then
                tmpString = "Keys: " & itemAtt.GetNamedItem("KeyCount").InnerText
                AddString(tmpString)
            End If

            'Material and Work
            tmpString = ""
            If itemAtt.GetNamedItem("MaterialName") IsNot Nothing Then
                ' MaterialID is read without a check, which relies on AddToXml writing
                ' MaterialName and MaterialID together.
                tmpString = "Material: " & itemAtt.GetNamedItem("MaterialName").InnerText & " (" & itemAtt.GetNamedItem("MaterialID").InnerText & ") "
            End If

            If (itemAtt.GetNamedItem("Workmanship") IsNot Nothing) And (itemAtt.GetNamedItem("WorkmanshipDivisor") IsNot Nothing) Then
                ' When both parts exist, the work figure is the total divided by the number of
                ' pieces, rounded to 2 places. For example, 20 over 3 shows "Work: 6.67".
                ' Otherwise WorkmanshipTotal is shown as stored.
                tmpString = tmpString & "   Work: " & Math.Round(Val(itemAtt.GetNamedItem("Workmanship").InnerText) / Val(itemAtt.GetNamedItem("WorkmanshipDivisor").InnerText), 2)
            Else
                If itemAtt.GetNamedItem("WorkmanshipTotal") IsNot Nothing Then
                    tmpString = tmpString & "   Work: " & itemAtt.GetNamedItem("WorkmanshipTotal").InnerText
                End If
            End If

            If tmpString.Length > 0 Then
                AddString(tmpString)
            End If

            tmpString = ""
            If itemAtt.GetNamedItem("ContainerSlot") IsNot Nothing Then
                ' A slot of "-1" is shown as "Equipped" and needs no Container attribute.
                ' Otherwise a location line appears only when Container exists, with pack "0"
                ' shown as "Main".
                If itemAtt.GetNamedItem("ContainerSlot").InnerText = "-1" Then
                    tmpString = "Equipped"
                Else
                    If itemAtt.GetNamedItem("Container") IsNot Nothing Then
                        If itemAtt.GetNamedItem("Container").InnerText = "0" Then
                            tmpString = "Pack: Main"
                        Else
                            tmpString = "Pack: " & itemAtt.GetNamedItem("Container").InnerText
                        End If
                        tmpString = tmpString & "     Slot: " & itemAtt.GetNamedItem("ContainerSlot").InnerText
                    End If
                End If
            End If
            If tmpString.Length > 0 Then
                AddString(tmpString)
            End If

            'Weapon Data
            If itemAtt.GetNamedItem("WeaponDamage") IsNot Nothing Then
                Dim damage As Integer
                Dim variance As Double = 0
                Dim dtype As Integer = 0


                ' WeaponDamage holds the maximum damage. The range and type default to 0 when
                ' absent, so a weapon with no variance shows the same low and high value.
                damage = CInt(itemAtt.GetNamedItem("WeaponDamage").InnerText)

                If itemAtt.GetNamedItem("WeaponDamageRange") IsNot Nothing Then
                    variance = CDbl(itemAtt.GetNamedItem("WeaponDamageRange").InnerText)
                End If

                If itemAtt.GetNamedItem("WeaponDamageType") IsNot Nothing Then
                    dtype = CInt(itemAtt.GetNamedItem("WeaponDamageType").InnerText)
                End If

                tmpString = impDescriptions.GetDamageTypes(dtype)
                ' The first range uses CInt for the low end, and the bracketed range keeps two
                ' decimals. For example, damage 21 with variance 0.3 gives 21 - CInt(6.3) = 15, so
                ' the line is "Damage: 15-21 [14.7-21] " followed by the type text.
                tmpString = "Damage: " & (damage - CInt(damage * variance)) & "-" & damage & " [" & Math.Round(damage - (damage * variance), 2).ToString & "-" & damage & "] " & tmpString
                AddString(tmpString)
            End If

            'Speed
            If itemAtt.GetNamedItem("WeaponSpeed") IsNot Nothing Then
                tmpString = "Speed: " & itemAtt.GetNamedItem("WeaponSpeed").InnerText
                AddString(tmpString)
            End If

            'Weapon Mods
            tmpString = ""
            ' Each modifier is stored as a multiplier. A value of exactly "1" means no change and
            ' is skipped. Otherwise 1 is subtracted and the result is shown as a percent, so 1.15
            ' appears as "Mod: 15.0%".
            If itemAtt.GetNamedItem("WeaponDamageBonus") IsNot Nothing Then
                If itemAtt.GetNamedItem("WeaponDamageBonus").InnerText <> "1" Then
                    tmpString = "Mod: " & Math.Round(CDbl(itemAtt.GetNamedItem("WeaponDamageBonus").InnerText) - 1, 2).ToString("0.0%")
                End If
            End If

            If itemAtt.GetNamedItem("WeaponAttackMod") IsNot Nothing Then
                If itemAtt.GetNamedItem("WeaponAttackMod").InnerText <> "1" Then
                    ' The spacing is added only when an earlier modifier produced text. The same
                    ' pattern joins every optional part on these lines.
                    If tmpString.Length > 0 Then
                        tmpString = tmpString & "     "
                    End If
                    tmpString = tmpString & "Att: " & Math.Round(CDbl(itemAtt.GetNamedItem("WeaponAttackMod").InnerText) - 1, 2).ToString("0.0%")
                End If
            End If

            If itemAtt.GetNamedItem("WeaponMeleeDefMod") IsNot Nothing Then
                If itemAtt.GetNamedItem("WeaponMeleeDefMod").InnerText <> "1" Then
                    If tmpString.Length > 0 Then
                        tmpString = tmpString & "     "
                    End If
                    tmpString = tmpString & "Def: " & Math.Round(CDbl(itemAtt.GetNamedItem("WeaponMeleeDefMod").InnerText) - 1, 2).ToString("0.0%")
                End If
            End If

            If tmpString.Length > 0 Then
                AddString(tmpString)
            End If


            ' Missile and magic defence go on their own row, separate from the damage, attack and
            ' melee defence row.
            tmpString = ""
            If itemAtt.GetNamedItem("WeaponMissleDefMod") IsNot Nothing Then
                If itemAtt.GetNamedItem("WeaponMissleDefMod").InnerText <> "1" Then
                    If tmpString.Length > 0 Then
                        tmpString = tmpString & "     "
                    End If
                    tmpString = tmpString & "Missle D: " & Math.Round(CDbl(itemAtt.GetNamedItem("WeaponMissleDefMod").InnerText) - 1, 2).ToString("0.0%")
                End If
            End If

            If itemAtt.GetNamedItem("WeaponMagicDefMod") IsNot Nothing Then
                If itemAtt.GetNamedItem("WeaponMagicDefMod").InnerText <> "1" Then
                    If tmpString.Length > 0 Then
                        tmpString = tmpString & "     "
                    End If
                    tmpString = tmpString & "Magic D: " & Math.Round(CDbl(itemAtt.GetNamedItem("WeaponMagicDefMod").InnerText) - 1, 2).ToString("0.0%")
                End If
            End If

            If tmpString.Length > 0 Then
                AddString(tmpString)
            End If

            'Elemental
            If itemAtt.GetNamedItem("WeaponElementalBonus") IsNot Nothing Then
                ' Without WandElementalType the element type stays 0, and that 0 is passed to
                ' GetDamageTypes.
                Dim etype As Integer = 0

                If itemAtt.GetNamedItem("WandElementalType") IsNot Nothing Then
                    etype = CInt(itemAtt.GetNamedItem("WandElementalType").InnerText)
                End If

                ' The text already starts with "Elemental: ", so it is never empty here and the
                ' separator is always added before "Bonus:".
                tmpString = "Elemental: " & impDescriptions.GetDamageTypes(etype)

                If itemAtt.GetNamedItem("WeaponElementalBonus") IsNot Nothing Then
                    If tmpString.Length > 0 Then
                        tmpString = tmpString & "     "
                    End If
                    tmpString = tmpString & "Bonus: " & itemAtt.GetNamedItem("WeaponElementalBonus").InnerText
                End If

                If itemAtt.GetNamedItem("WeaponElementalVsMonster") IsNot Nothing Then
                    If itemAtt.GetNamedItem("WeaponElementalVsMonster").InnerText <> "1" Then
                        If tmpString.Length > 0 Then
                            tmpString = tmpString & "     "
                        End If
                        tmpString = tmpString & "Mob: " & Math.Round(CDbl(itemAtt.GetNamedItem("WeaponElementalVsMonster").InnerText) - 1, 2).ToString("0.0%")
                    End If
                End If

                AddString(tmpString)
            End If

            ' iArmorLevel stays 0 when there is no ArmourLevel attribute. That is why the
            ' protection brackets then show 0.
            Dim iArmorLevel As Integer = 0
            If itemAtt.GetNamedItem("ArmourLevel") IsNot Nothing Then
                iArmorLevel = CInt(itemAtt.GetNamedItem("ArmourLevel").InnerText)
                AddString("Base AL: " & iArmorLevel)
            End If

            ' The bracketed figure on each protection line is the base AL times the protection,
            ' not the Coverage attribute. Example: base AL 200 and slashing 1.20 show "Slashing:
            ' 1.20 [240]". With no ArmourLevel the brackets show 0.
            'Protections
            'Protections are added as seperated Attributes to prevent problems if Coverage changes in the future.
            'Slashing
            Dim dblProt As Double = 0
            If itemAtt.GetNamedItem("ProtSlashing") IsNot Nothing Then
                dblProt = Val(itemAtt.GetNamedItem("ProtSlashing").InnerText)
                ' Val returns 0 for text it cannot read as a number, so protections that are zero
                ' or unreadable produce no line.
                If dblProt <> 0 Then
                    tmpString = "Slashing: " & dblProt.ToString("0.00") & " [" & Math.Round((iArmorLevel * dblProt), 0) & "]"
                    AddString(tmpString)
                End If
            End If

            'Piercing
            dblProt = 0
            If itemAtt.GetNamedItem("ProtPiercing") IsNot Nothing Then
                dblProt = Val(itemAtt.GetNamedItem("ProtPiercing").InnerText)
                If dblProt <> 0 Then
                    tmpString = "Piercing: " & dblProt.ToString("0.00") & " [" & Math.Round((iArmorLevel * dblProt), 0) & "]"
                    AddString(tmpString)
                End If
            End If

            'Bludgeon
            dblProt = 0
            If itemAtt.GetNamedItem("ProtBludgeon") IsNot Nothing Then
                dblProt = Val(itemAtt.GetNamedItem("ProtBludgeon").InnerText)
                If dblProt <> 0 Then
                    tmpString = "Bludgeon: " & dblProt.ToString("0.00") & " [" & Math.Round((iArmorLevel * dblProt), 0) & "]"
                    AddString(tmpString)
                End If
            End If

            'Fire
            dblProt = 0
            If itemAtt.GetNamedItem("ProtFire") IsNot Nothing Then
                dblProt = Val(itemAtt.GetNamedItem("ProtFire").InnerText)
                If dblProt <> 0 Then
                    tmpString = "Fire: " & dblProt.ToString("0.00") & " [" & Math.Round((iArmorLevel * dblProt), 0) & "]"
                    AddString(tmpString)
                End If
            End If

            'Cold
            dblProt = 0
            If itemAtt.GetNamedItem("ProtCold") IsNot Nothing Then
                dblProt = Val(itemAtt.GetNamedItem("ProtCold").InnerText)
                If dblProt <> 0 Then
                    tmpString = "Cold: " & dblProt.ToString("0.00") & " [" & Math.Round((iArmorLevel * dblProt), 0) & "]"
                    AddString(tmpString)
                End If
            End If

            'Acid
            dblProt = 0
            If itemAtt.GetNamedItem("ProtAcid") IsNot Nothing Then
                dblProt = Val(itemAtt.GetNamedItem("ProtAcid").InnerText)
                If dblProt <> 0 Then
                    tmpString = "Acid: " & dblProt.ToString("0.00") & " [" & Math.Round((iArmorLevel * dblProt), 0) & "]"
                    AddString(tmpString)
                End If
            End If

            'Electrical
            dblProt = 0
            If itemAtt.GetNamedItem("ProtElectrical") IsNot Nothing Then
                dblProt = Val(itemAtt.GetNamedItem("ProtElectrical").InnerText)
                If dblProt <> 0 Then
                    tmpString = "Electrical: " & dblProt.ToString("0.00") & " [" & Math.Round((iArmorLevel * dblProt), 0) & "]"
                    AddString(tmpString)
                End If
            End If

            'Spells
            Dim spellsNode As System.Xml.XmlNode = itemNode.SelectSingleNode("Spells")
            If spellsNode IsNot Nothing Then
                Dim spell As System.Xml.XmlNode
                Dim spellstr As String = "Spells: "

                ' The first spell gets the "Spells: " label. Later spells get eight spaces, which
                ' is the label's width, so the names line up under each other.
                For Each spell In spellsNode
                    AddString(spellstr & spell.InnerText)
                    spellstr = "        "
                Next

                'Magic Data
                tmpString = ""
                'SpellCraft
                If itemAtt.GetNamedItem("Spellcraft") IsNot Nothing Then
                    tmpString = "SpellCraft: " & itemAtt.GetNamedItem("Spellcraft").InnerText
                End If
                'Lore
                If itemAtt.GetNamedItem("ReqLore") IsNot Nothing Then
                    If (tmpString <> "") Then
                        tmpString = tmpString & "     "
                    End If
                    tmpString = tmpString & "Lore: " & itemAtt.GetNamedItem("ReqLore").InnerText
                End If

                If tmpString.Length > 0 Then
                    AddString(tmpString)
                End If

                tmpString = ""
                If itemAtt.GetNamedItem("ReqSkillName") IsNot Nothing Then
                    ' The skill name may be empty. With a level present, this row can read "Skill:
                    ' [level]", and with only the level it reads " [level]".
                    tmpString = "Skill: " & itemAtt.GetNamedItem("ReqSkillName").InnerText
                End If

                If itemAtt.GetNamedItem("ReqSkillLevel") IsNot Nothing Then
                    tmpString = tmpString & " [" & itemAtt.GetNamedItem("ReqSkillLevel").InnerText & "]"
                End If

                If tmpString.Length > 0 Then
                    AddString(tmpString)
                End If

                'Rank
                If itemAtt.GetNamedItem("ReqRank") IsNot Nothing Then
                    tmpString = "Rank: " & itemAtt.GetNamedItem("ReqRank").InnerText
                    AddString(tmpString)
                End If

                'Race 
                If itemAtt.GetNamedItem("ReqRace") IsNot Nothing Then
                    tmpString = "Race: " & itemAtt.GetNamedItem("ReqRace").InnerText
                    AddString(tmpString)
                End If


                tmpString = ""
                'Mana
                If itemAtt.GetNamedItem("ManaMax") IsNot Nothing Then
                    tmpString = "Mana: " & itemAtt.GetNamedItem("ManaMax").InnerText
                End If

                'ManaRate - Put in slash and sec.
                If itemAtt.GetNamedItem("ManaRate") IsNot Nothing Then
                    ' ManaRate is stored as whole seconds per mana point. CLng removes any decimal
                    ' part before it is shown as "1/20sec.".
                    tmpString = tmpString & " 1/" & CLng(itemAtt.GetNamedItem("ManaRate").InnerText) & "sec."
                End If

                If tmpString.Length > 0 Then
                    AddString(tmpString)
                End If
                'Cmod
                If itemAtt.GetNamedItem("ManaCMod") IsNot Nothing Then
                    ' ManaCMod is shown directly as a percent after rounding to 2 places. For
                    ' example, 0.256 becomes 0.26 and is shown as "Mana Conv: 26.0%".
                    tmpString = "Mana Conv: " & (Math.Round(CDbl(itemAtt.GetNamedItem("ManaCMod").InnerText), 2)).ToString("0.0%")
                    AddString(tmpString)
                End If
            End If

            If itemAtt.GetNamedItem("WieldReqName") IsNot Nothing Then
                ' AddToXml writes WieldReqName and WieldReqAmount together. The shorter form
                ' covers Item nodes that have the name without the amount.
                If itemAtt.GetNamedItem("WieldReqAmount") IsNot Nothing Then
                    tmpString = "Wield Req: " & itemAtt.GetNamedItem("WieldReqName").InnerText & " " & itemAtt.GetNamedItem("WieldReqAmount").InnerText
                Else
                    tmpString = "Wield Req: " & itemAtt.GetNamedItem("WieldReqName").InnerText
                End If
                AddString(tmpString)
            End If

            'Tinks
            If itemAtt.GetNamedItem("TinkerCount") IsNot Nothing Then
                ' With a last tinkerer known, the line names that person and puts the count in
                ' parentheses. Otherwise only the count is shown.
                If Not (itemAtt.GetNamedItem("LastTinkerer") Is Nothing) Then
                    tmpString = "Tinker: " & itemAtt.GetNamedItem("LastTinkerer").InnerText & " (" & itemAtt.GetNamedItem("TinkerCount").InnerText & ")"
                Else
                    tmpString = "Tinkered: " & itemAtt.GetNamedItem("TinkerCount").InnerText
                End If
                AddString(tmpString)

                'Imbued By
                If itemAtt.GetNamedItem("ImbuedBy") IsNot Nothing Then
                    tmpString = "Imbued By: " & itemAtt.GetNamedItem("ImbuedBy").InnerText
                    AddString(tmpString)
                End If
            End If

            If itemAtt.GetNamedItem("Creator") IsNot Nothing Then
                AddString("Creator: " & itemAtt.GetNamedItem("Creator").InnerText)
            End If

            'Note for books only
            If itemAtt.GetNamedItem("Inscription") IsNot Nothing Then
                AddString(itemAtt.GetNamedItem("Inscription").InnerText)
            End If
            If itemAtt.GetNamedItem("InscriptionAuthor") IsNot Nothing Then
                AddString(itemAtt.GetNamedItem("InscriptionAuthor").InnerText)
            End If

        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Display Item - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row to listDisplay and puts the text in column 1. Failures are logged, not thrown,
    ''' so DisplayItem goes on to its next line.
    ''' </summary>
    Private Shared Sub AddString(ByVal inString As String)

        Try
            Dim row As ListRow = ItemDisplay.listDisplay.Add()
            row.Item(1).Item(0) = inString

        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Add String - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    'Builds an XPath string literal that may contain both kinds of quotes
    Private Shared Function XPathLiteral(ByVal value As String) As String
        If value Is Nothing Then value = ""
        If Not value.Contains("'") Then Return "'" & value & "'"
        If Not value.Contains("""") Then Return """" & value & """"
        Return "concat('" & value.Replace("'", "', ""'"", '") & "')"
    End Function

    ''' <summary>
    ''' Loads a saved inventory file and copies each Item that matches the pattern into xmlItems
    ''' under its Items root. Each copy is tagged with the file's server and player name. A missing
    ''' file does nothing, and any other failure, such as a missing Server or PlayerName attribute,
    ''' is logged and stops the search.
    ''' </summary>
    Friend Shared Sub SearchXML(ByVal fileName As String, ByVal searchPattern As String)
        Try
            Dim fi As New System.IO.FileInfo(fileName)

            If fi.Exists Then
                Dim tmpXMldoc As New System.Xml.XmlDocument
                tmpXMldoc.Load(fileName)

                Dim itemsNode As System.Xml.XmlNode
                itemsNode = tmpXMldoc.SelectSingleNode("//Items")

                If itemsNode IsNot Nothing Then
                    Dim itemNode As System.Xml.XmlNode
                    Dim tempNode As System.Xml.XmlNode
                    ' These are read with Attributes(...).Value and no check, so a file whose
                    ' Items root lacks either attribute ends in the catch and nothing is imported.
                    Dim server As String = itemsNode.Attributes("Server").Value
                    Dim playername As String = itemsNode.Attributes("PlayerName").Value
                    Dim searchPath As String = ""
                    ' The pattern is quoted once and reused in every condition. Quotes inside it
                    ' cannot end the XPath string early.
                    Dim patternLiteral As String = XPathLiteral(searchPattern)

                    Dim newAttrib As System.Xml.XmlAttribute

                    If impGlobals.impSettings.SearchName Then
                        ' Only the item's text is uppercased, while the pattern is used as given.
                        ' This means letters in searchPattern match only when they are uppercase.
                        searchPath = "contains(translate(@ItemName,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ'), " & patternLiteral & ")"
                    End If

                    ' Each enabled field adds one condition, and the conditions are joined with
                    ' "or". An item matches when any enabled field contains the pattern.
                    If impGlobals.impSettings.SearchDescription Then
                        If searchPath.Length > 0 Then
                            searchPath = searchPath & " or "
                        End If
                        searchPath = searchPath & "contains(translate(@Description,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ'), " & patternLiteral & ")"
                    End If

                    If impGlobals.impSettings.SearchSpells Then
                        If searchPath.Length > 0 Then
                            searchPath = searchPath & " or "
                        End If
                        ' This condition is true when any Spell element under the item has text
                        ' containing the pattern.
                        searchPath = searchPath & ".//Spell[contains(translate(.,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ'), " & patternLiteral & ")]"
                    End If

                    Dim nodelist As System.Xml.XmlNodeList = tmpXMldoc.SelectNodes("//Items/Item[" & searchPath & "]")
                    ' The matches go into xmlItems under its Items root. That root must already
                    ' exist, for example from ClearXML.
                    Dim parentNode As System.Xml.XmlNode = xmlItems.SelectSingleNode("//Items")

                    For Each itemNode In nodelist
                        ' A node from another document cannot be appended directly. ImportNode
                        ' with True makes a deep copy owned by xmlItems, including the Spells
                        ' child.
                        tempNode = xmlItems.ImportNode(itemNode, True)
                        'Server
                        newAttrib = xmlItems.CreateAttribute("Server")
                        newAttrib.InnerText = server
                        tempNode.Attributes.SetNamedItem(newAttrib)

                        'Players Name
                        newAttrib = xmlItems.CreateAttribute("Owner")
                        newAttrib.InnerText = playername
                        tempNode.Attributes.SetNamedItem(newAttrib)

                        parentNode.AppendChild(tempNode)
                    Next
                End If
            End If

        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Search XML - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

End Class
