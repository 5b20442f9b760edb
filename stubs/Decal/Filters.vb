' Stand-in for Decal's file service (part of the Decal host stand-in): the game's data tables,
' filled from the tables element of the world file in place of the game's data files.

Namespace Decal.Filters

    Public Class TableEntry
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String
        ''' <summary>A spell's school; Nothing for other entries.</summary>
        Public ReadOnly Property School As TableEntry

        Friend Sub New(id As Integer, name As String, school As TableEntry)
            Me.Id = id
            Me.Name = name
            Me.School = school
        End Sub
    End Class

    Public MustInherit Class DataTable
        Friend ReadOnly Entries As New Dictionary(Of Integer, TableEntry)

        ''' <summary>Nothing for an id the table lacks.</summary>
        Public Function GetById(id As Integer) As TableEntry
            Dim entry As TableEntry = Nothing
            Entries.TryGetValue(id, entry)
            Return entry
        End Function
    End Class

    Public Class SpellTable
        Inherits DataTable
    End Class

    Public Class SkillTable
        Inherits DataTable
    End Class

    Public Class MaterialTable
        Inherits DataTable
    End Class

    Public Class SpeciesTable
        Inherits DataTable
    End Class

    Public Class ComponentTable
        Inherits DataTable
    End Class

    Public Class FileService
        Public ReadOnly Property SpellTable As New SpellTable
        Public ReadOnly Property SkillTable As New SkillTable
        Public ReadOnly Property MaterialTable As New MaterialTable
        Public ReadOnly Property SpeciesTable As New SpeciesTable
        Public ReadOnly Property ComponentTable As New ComponentTable

        ''' <summary>Fills the tables from elements such as &lt;spell id name school/&gt; and &lt;skill id name/&gt;.</summary>
        Friend Sub Load(tables As XmlElement)
            If tables Is Nothing Then Return
            For Each node As XmlElement In tables.ChildNodes.OfType(Of XmlElement)()
                Dim table As DataTable = Nothing
                Select Case node.Name
                    Case "spell" : table = SpellTable
                    Case "skill" : table = SkillTable
                    Case "material" : table = MaterialTable
                    Case "species" : table = SpeciesTable
                    Case "component" : table = ComponentTable
                End Select
                If table Is Nothing Then Continue For
                Dim school As TableEntry = Nothing
                If node.HasAttribute("school") Then school = New TableEntry(0, node.GetAttribute("school"), Nothing)
                Dim id As Integer = CInt(node.GetAttribute("id"))
                table.Entries(id) = New TableEntry(id, node.GetAttribute("name"), school)
            Next
        End Sub
    End Class

End Namespace
