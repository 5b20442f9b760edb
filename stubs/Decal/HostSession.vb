' The host program's stand-in for Decal, the game client and the game server: it sets up the
' character and the world from a world file, loads the plug-in from its dll as Decal does, starts
' it with the character already known, and carries out a player's commands, one a line.
Imports System.Reflection
Imports Decal.Adapter.Wrappers

Namespace Decal.Adapter

    Public Class HostSession
        Public ReadOnly Property Core As New CoreManager
        Public ReadOnly Property Host As PluginHost
        Public ReadOnly Property Plugin As PluginBase
        ''' <summary>Objects outside the world: released ones, and those the world file marks absent.</summary>
        Private ReadOnly Outside As New List(Of WorldObject)
        Private ReadOnly Output As TextWriter
        Private Stopped As Boolean

        Public Sub New(pluginDll As String, worldFile As String, output As TextWriter)
            Me.Output = output
            Host = New PluginHost(New HooksWrapper(output))
            LoadWorld(worldFile)

            Dim plugType As Type = Assembly.LoadFrom(pluginDll).GetTypes().First(Function(t) t.IsSubclassOf(GetType(PluginBase)) AndAlso Not t.IsAbstract)
            Plugin = CType(Activator.CreateInstance(plugType), PluginBase)
            Plugin.Start(Host, Core)
            Core.CharacterFilter.RaiseLogin()
        End Sub

        Private Sub LoadWorld(worldFile As String)
            Dim doc As New XmlDocument
            doc.Load(worldFile)
            Dim character As XmlElement = doc.SelectSingleNode("/world/character")
            With Core.CharacterFilter
                .Id = CInt(character.GetAttribute("id"))
                .Name = character.GetAttribute("name")
                .Server = character.GetAttribute("server")
                Dim monarch As XmlElement = character.SelectSingleNode("monarch")
                If monarch IsNot Nothing Then .Monarch = New AllegianceInfoWrapper(CInt(monarch.GetAttribute("id")), monarch.GetAttribute("name"))
            End With
            Core.WorldFilter.CharacterId = Core.CharacterFilter.Id
            Core.FileService.Load(doc.SelectSingleNode("/world/tables"))

            For Each node As XmlElement In doc.SelectNodes("/world/objects/object")
                Dim wo As New WorldObject(CInt(node.GetAttribute("id")))
                wo.Known("S" & CInt(StringValueKey.Name)) = node.GetAttribute("name")
                If node.HasAttribute("class") Then wo.ObjectClass = [Enum].Parse(GetType(ObjectClass), node.GetAttribute("class"))
                wo.Container = CInt(node.GetAttribute("container"))
                If node.HasAttribute("slot") Then wo.Known("L" & WorldObject.SlotKey) = CInt(node.GetAttribute("slot"))
                If node.HasAttribute("category") Then wo.Known("L" & CInt(LongValueKey.Category)) = CInt(node.GetAttribute("category"))
                ReadValues(node, wo.Known, wo.Spells)
                Dim ident As XmlElement = node.SelectSingleNode("ident")
                If ident IsNot Nothing Then ReadValues(ident, wo.Unknown, wo.UnknownSpells)
                If node.GetAttribute("identified") = "true" Then wo.Identify()
                If node.GetAttribute("present") = "false" Then Outside.Add(wo) Else Core.WorldFilter.Objects.Add(wo)
            Next
        End Sub

        ''' <summary>Reads &lt;long|double|string key="name or number" value="..."/&gt; and &lt;spell id/&gt;.</summary>
        Private Shared Sub ReadValues(node As XmlElement, values As Dictionary(Of String, Object), spells As List(Of Integer))
            For Each item As XmlElement In node.ChildNodes.OfType(Of XmlElement)()
                Dim key As String = item.GetAttribute("key")
                Dim value As String = item.GetAttribute("value")
                Select Case item.Name
                    Case "long" : values("L" & CInt([Enum].Parse(GetType(LongValueKey), key))) = CInt(value)
                    Case "double" : values("D" & CInt([Enum].Parse(GetType(DoubleValueKey), key))) = Double.Parse(value, Globalization.CultureInfo.InvariantCulture)
                    Case "string" : values("S" & CInt([Enum].Parse(GetType(StringValueKey), key))) = value
                    Case "spell" : spells.Add(CInt(item.GetAttribute("id")))
                End Select
            Next
        End Sub

        ''' <summary>A control of the open views, the newest view first.</summary>
        Private Function FindControl(name As String) As ControlWrapper
            For i As Integer = Host.Views.Count - 1 To 0 Step -1
                Dim ctrl = Host.Views(i).Controls(name)
                If ctrl IsNot Nothing Then Return ctrl
            Next
            Throw New ArgumentException("No control " & name)
        End Function

        Private Function FindObject(id As String) As WorldObject
            Dim wo = Core.WorldFilter.Find(CInt(id))
            If wo Is Nothing Then Throw New ArgumentException("No object " & id)
            Return wo
        End Function

        ''' <summary>Carries out one command; False once the session has ended.</summary>
        Public Function Execute(line As String) As Boolean
            line = line.Trim()
            If line.Length = 0 OrElse Stopped Then Return Not Stopped
            If line.StartsWith("/") OrElse line.StartsWith("@") Then
                If Not Plugin.TypeCommand(line) Then Output.WriteLine("chat: " & line)
                Return True
            End If
            Dim words As String() = line.Split(New Char() {" "c}, 3)
            Dim arg1 As String = If(words.Length > 1, words(1), "")
            Dim rest As String = If(words.Length > 2, words(2), "")
            Try
                Select Case words(0)
                    Case "click", "check", "choose", "type", "select"
                        FindControl(arg1).Act(words(0), rest)
                    Case "show"
                        Output.WriteLine(FindControl(arg1).Describe())
                    ' Identify requests the plug-in queues get no answer until a reply command,
                    ' whereas the game server answers them by itself. A reply with no number
                    ' answers every queued request in order. An id that is no longer in the world
                    ' still uses up one of the count.
                    Case "reply"
                        Dim count As Integer = If(arg1 = "", Integer.MaxValue, CInt(arg1))
                        While count > 0 AndAlso Host.Actions.Pending.Count > 0
                            Dim wo = Core.WorldFilter.Find(Host.Actions.Pending.Dequeue())
                            count -= 1
                            If wo Is Nothing Then Continue While
                            wo.Identify()
                            Core.WorldFilter.RaiseChange(wo, WorldChangeType.IdentReceived)
                        End While
                    ' ident identifies an object even when nothing asked for it, raising the same
                    ' IdentReceived event as a reply.
                    Case "ident"
                        Dim wo = FindObject(arg1)
                        wo.Identify()
                        Core.WorldFilter.RaiseChange(wo, WorldChangeType.IdentReceived)
                    Case "open"
                        Host.Actions.Opened = FindObject(arg1).Id
                    Case "close"
                        Host.Actions.Opened = 0
                    ' move gives both slot keys the same number; without a slot number only the
                    ' container changes.
                    Case "move"
                        Dim wo = FindObject(arg1)
                        Dim place As String() = rest.Split(" "c)
                        wo.Container = CInt(place(0))
                        If place.Length > 1 Then
                            wo.Known("L" & WorldObject.SlotKey) = CInt(place(1))
                            wo.Known("L" & CInt(LongValueKey.SlotLegacy)) = CInt(place(1))
                        End If
                        Core.WorldFilter.RaiseChange(wo, WorldChangeType.StorageChange)
                    Case "release"
                        Dim wo = FindObject(arg1)
                        Outside.Add(wo)
                        Core.WorldFilter.RaiseRelease(wo)
                    ' Only an object that was released, or that the world file marks absent, can
                    ' be created again; RaiseCreate puts it back in the world before the plug-in
                    ' hears of it.
                    Case "create"
                        Dim wo = Outside.Find(Function(o) o.Id = CInt(arg1))
                        If wo Is Nothing Then Throw New ArgumentException("No object outside the world: " & arg1)
                        Outside.Remove(wo)
                        Core.WorldFilter.RaiseCreate(wo)
                    Case "logoff"
                        Core.CharacterFilter.RaiseLogoff()
                    Case "quit"
                        Quit()
                    Case Else
                        Output.WriteLine("unknown command: " & words(0))
                End Select
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
                Output.WriteLine("error: " & ex.Message)
            End Try
            Return Not Stopped
        End Function

        ''' <summary>Ends the session: the host shuts the plug-in down.</summary>
        Public Sub Quit()
            If Stopped Then Return
            Stopped = True
            Plugin.Stop()
        End Sub
    End Class

End Namespace
