' Stand-in for Decal's world and character filters (part of the Decal host stand-in).
' The world's objects and the character come from the world file that the host program reads.
' Value keys: the numbers that the plug-in reads by number stand here under the names it reads
' them by; the other named keys take small numbers that the plug-in uses for nothing else.

Namespace Decal.Adapter.Wrappers

    Public Enum LongValueKey
        Category = 1
        Behavior = 2
        Burden = 3
        Value = 4
        Icon = 6
        SlotLegacy = 7
        ArmorLevel = 28
        Workmanship = 105
        MaximumMana = 108
        LoreRequirement = 109
        RankRequirement = 110
        SkillLevelReq = 115
        Material = 131
        WieldReqType = 158
        WieldReqAttribute = 159
        WieldReqValue = 160
        NumberItemsSalvagedFrom = 170
        NumberTimesTinkered = 171
        ActivationReqSkillID = 176
        Imbued = 179
        Heritage = 188
        SpellCount = 218103838
        WeapSpeed = 218103839
        DamageType = 218103841
        MaxDamage = 218103842
    End Enum

    Public Enum DoubleValueKey
        ManaRateOfChange = 5
        MeleeDefenseBonus = 29
        MissileDBonus = 149
        MagicDBonus = 150
        SlashProt = 167772160
        PierceProt = 167772161
        BludgeonProt = 167772162
        AcidProt = 167772163
        LightningProt = 167772164
        FireProt = 167772165
        ColdProt = 167772166
        SalvageWorkmanship = 167772169
        Variance = 167772171
        AttackBonus = 167772172
        Range = 167772173
        DamageBonus = 167772174
    End Enum

    Public Enum StringValueKey
        Name = 1
    End Enum

    ''' <summary>Objects of any other class are given by number in the world file.</summary>
    Public Enum ObjectClass
        Container = 1
        Foci = 2
    End Enum

    Public Enum WorldChangeType
        IdentReceived = 1
        StorageChange = 2
    End Enum

    ''' <summary>
    ''' One object of the world. Values are kept by key type and number; what the world file puts
    ''' under an object's ident element is known only once the server has identified it.
    ''' </summary>
    Public Class WorldObject
        Friend Const SlotKey As Integer = 218103817
        Public ReadOnly Property Id As Integer
        Public Property ObjectClass As ObjectClass
        Public Property Container As Integer
        Public Property HasIdData As Boolean
        Friend ReadOnly Known As New Dictionary(Of String, Object)
        Friend ReadOnly Unknown As New Dictionary(Of String, Object)
        Friend ReadOnly Spells As New List(Of Integer)
        Friend ReadOnly UnknownSpells As New List(Of Integer)

        Friend Sub New(id As Integer)
            Me.Id = id
        End Sub

        ''' <summary>The server's answer to an identify request: the object gets its ID data.</summary>
        Friend Sub Identify()
            ' Values under ident overwrite any the object already knows under the same key. Spells
            ' are appended, so a spell in both lists appears twice.
            For Each pair In Unknown
                Known(pair.Key) = pair.Value
            Next
            Unknown.Clear()
            Spells.AddRange(UnknownSpells)
            UnknownSpells.Clear()
            HasIdData = True
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Values(StringValueKey.Name)
            End Get
        End Property

        Public ReadOnly Property Category As Integer
            Get
                Return Values(LongValueKey.Category)
            End Get
        End Property

        Public ReadOnly Property Spell(index As Integer) As Integer
            Get
                Return Spells(index)
            End Get
        End Property

        ''' <summary>Sets value, of the type the value is kept in, only when the object has that key.</summary>
        Private Function Find(Of T)(key As String, ByRef value As T) As Boolean
            Dim found As Object = Nothing
            ' SpellCount comes from the spell list whenever the object has any spell, ahead of a
            ' value stored under that key. For example, two spell entries give 2 even if the world
            ' file sets SpellCount to 5. With no spells, the stored value is used if there is one.
            If key = "L" & CInt(LongValueKey.SpellCount) AndAlso Spells.Count > 0 Then
                found = Spells.Count
            ElseIf Not Known.TryGetValue(key, found) Then
                Return False
            End If
            value = CType(found, T)
            Return True
        End Function

        Public ReadOnly Property Values(key As LongValueKey, Optional defaultValue As Integer = 0) As Integer
            Get
                Dim value As Integer = defaultValue
                Exists(key, value)
                Return value
            End Get
        End Property

        Public ReadOnly Property Values(key As DoubleValueKey) As Double
            Get
                Dim value As Double = 0.0
                Exists(key, value)
                Return value
            End Get
        End Property

        Public ReadOnly Property Values(key As StringValueKey) As String
            Get
                Dim value As String = ""
                Exists(key, value)
                Return value
            End Get
        End Property

        Public Function Exists(key As LongValueKey, ByRef value As Integer) As Boolean
            Return Find("L" & CInt(key), value)
        End Function

        Public Function Exists(key As DoubleValueKey, ByRef value As Double) As Boolean
            Return Find("D" & CInt(key), value)
        End Function

        Public Function Exists(key As StringValueKey, ByRef value As String) As Boolean
            Return Find("S" & CInt(key), value)
        End Function
    End Class

    ''' <summary>Keeps the objects whose Category shares a bit with the mask.</summary>
    Public Class ByCategoryFilter
        Private ReadOnly Mask As Integer

        Public Sub New(mask As Integer)
            Me.Mask = mask
        End Sub

        Friend Function Keeps(wo As WorldObject) As Boolean
            Return (wo.Category And Mask) <> 0
        End Function
    End Class

    Public Class WorldObjectCollection
        Implements IEnumerable(Of WorldObject)

        Private ReadOnly Items As List(Of WorldObject)
        Private Filter As ByCategoryFilter

        Friend Sub New(items As List(Of WorldObject))
            Me.Items = items
        End Sub

        Public Sub SetFilter(filter As ByCategoryFilter)
            Me.Filter = filter
        End Sub

        Private Function Kept() As List(Of WorldObject)
            If Filter Is Nothing Then Return Items
            Return Items.FindAll(AddressOf Filter.Keeps)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Kept().Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of WorldObject) Implements IEnumerable(Of WorldObject).GetEnumerator
            Return Kept().GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ChangeObjectEventArgs
        Inherits EventArgs
        Public ReadOnly Property Changed As WorldObject
        Public ReadOnly Property Change As WorldChangeType
        Friend Sub New(changed As WorldObject, change As WorldChangeType)
            Me.Changed = changed
            Me.Change = change
        End Sub
    End Class

    Public Class CreateObjectEventArgs
        Inherits EventArgs
        Public ReadOnly Property [New] As WorldObject
        Friend Sub New(created As WorldObject)
            _New = created
        End Sub
    End Class

    Public Class ReleaseObjectEventArgs
        Inherits EventArgs
        Public ReadOnly Property Released As WorldObject
        Friend Sub New(released As WorldObject)
            Me.Released = released
        End Sub
    End Class

    Public Class WorldFilter
        Friend ReadOnly Objects As New List(Of WorldObject)
        Friend CharacterId As Integer

        Public Event ChangeObject As EventHandler(Of ChangeObjectEventArgs)
        Public Event CreateObject As EventHandler(Of CreateObjectEventArgs)
        Public Event ReleaseObject As EventHandler(Of ReleaseObjectEventArgs)

        Friend Function Find(id As Integer) As WorldObject
            Return Objects.Find(Function(o) o.Id = id)
        End Function

        ''' <summary>All the character carries, packs inside packs included.</summary>
        Public Function GetInventory() As WorldObjectCollection
            ' The collection is filled at the call, so objects created, released or moved
            ' afterwards are not in it. A filter set later is applied at each Count and
            ' enumeration.
            Return New WorldObjectCollection(Objects.FindAll(AddressOf Carried))
        End Function

        Private Function Carried(wo As WorldObject) As Boolean
            Dim holder As Integer = wo.Container
            ' The walk up the containers stops after Objects.Count + 1 steps, so containers that
            ' hold each other end in False rather than an endless loop.
            For depth As Integer = 0 To Objects.Count
                If holder = CharacterId Then Return True
                Dim outer As WorldObject = Find(holder)
                If outer Is Nothing Then Return False
                holder = outer.Container
            Next
            Return False
        End Function

        Public Function GetByContainer(container As Integer) As WorldObjectCollection
            Return New WorldObjectCollection(Objects.FindAll(Function(o) o.Container = container))
        End Function

        Friend Sub RaiseChange(wo As WorldObject, change As WorldChangeType)
            RaiseEvent ChangeObject(Me, New ChangeObjectEventArgs(wo, change))
        End Sub

        Friend Sub RaiseCreate(wo As WorldObject)
            ' The object joins the world before CreateObject is raised and leaves it before
            ' ReleaseObject, so handlers that query the world already see the change.
            Objects.Add(wo)
            RaiseEvent CreateObject(Me, New CreateObjectEventArgs(wo))
        End Sub

        Friend Sub RaiseRelease(wo As WorldObject)
            Objects.Remove(wo)
            RaiseEvent ReleaseObject(Me, New ReleaseObjectEventArgs(wo))
        End Sub
    End Class

    Public Class AllegianceInfoWrapper
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String
        Friend Sub New(id As Integer, name As String)
            Me.Id = id
            Me.Name = name
        End Sub
    End Class

    Public Class LoginEventArgs
        Inherits EventArgs
        Public ReadOnly Property Id As Integer
        Friend Sub New(id As Integer)
            Me.Id = id
        End Sub
    End Class

    Public Class LogoffEventArgs
        Inherits EventArgs
    End Class

    Public Class CharacterFilter
        Public Property Id As Integer
        Public Property Name As String
        Public Property Server As String
        ''' <summary>Nothing for a character without a monarch.</summary>
        Public Property Monarch As AllegianceInfoWrapper

        Public Event Login As EventHandler(Of LoginEventArgs)
        Public Event LoginComplete As EventHandler
        Public Event Logoff As EventHandler(Of LogoffEventArgs)

        ''' <summary>
        ''' Login and LoginComplete fire one right after the other, with no world data arriving
        ''' between them.
        ''' </summary>
        Friend Sub RaiseLogin()
            RaiseEvent Login(Me, New LoginEventArgs(Id))
            RaiseEvent LoginComplete(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseLogoff()
            RaiseEvent Logoff(Me, New LogoffEventArgs)
        End Sub
    End Class

End Namespace
