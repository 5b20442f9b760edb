' Stand-in for Decal's views and control wrappers (part of the Decal host stand-in).
' A view is read from Decal-style view XML: <view title width height> holding nested
' <control progid="DecalControls.Kind" name="..."> elements, a list's <column progid> children.
' Id rule: every <control> element of a view gets, in document order, the ids 0, 1, 2, ...
' Setting a control from code raises no event; only a player's act (the host program's click,
' check, choose, type and select) raises the event the host raises.
Imports System.Drawing
Imports Decal.Adapter

Namespace Decal.Adapter.Wrappers

    Public Class ViewWrapper
        Implements IDisposable

        Private ReadOnly Owner As PluginHost
        Friend ReadOnly Items As New List(Of ControlWrapper)
        Public Property Title As String
        Public Property Position As Rectangle

        Friend Sub New(owner As PluginHost, doc As XmlDocument)
            Me.Owner = owner
            Dim root As XmlElement = doc.DocumentElement
            Title = root.GetAttribute("title")
            Position = New Rectangle(0, 0, Val(root.GetAttribute("width")), Val(root.GetAttribute("height")))
            ' //control finds controls at any nesting depth. Controls returns the first match, so
            ' a name used twice reaches only the earlier control.
            For Each node As XmlElement In root.SelectNodes("//control")
                Items.Add(ControlWrapper.Create(Items.Count, node))
            Next
        End Sub

        ''' <summary>The control of that name, or Nothing.</summary>
        Public ReadOnly Property Controls(name As String) As ControlWrapper
            Get
                Return Items.Find(Function(c) c.Name = name)
            End Get
        End Property

        ''' <summary>Every open view is shown, so there is nothing more to do.</summary>
        Public Sub Activate()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing only drops the view from the host's list, and a second Dispose changes
            ' nothing more.
            Owner.Views.Remove(Me)
        End Sub
    End Class

    Public Class ControlWrapper
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String

        Protected Sub New(id As Integer, node As XmlElement)
            Me.Id = id
            Name = node.GetAttribute("name")
        End Sub

        Friend Shared Function Create(id As Integer, node As XmlElement) As ControlWrapper
            Select Case node.GetAttribute("progid").Replace("DecalControls.", "")
                Case "PushButton" : Return New PushButtonWrapper(id, node)
                Case "Button" : Return New ButtonWrapper(id, node)
                Case "Checkbox" : Return New CheckBoxWrapper(id, node)
                Case "Choice" : Return New ChoiceWrapper(id, node)
                Case "Edit" : Return New TextBoxWrapper(id, node)
                Case "StaticText" : Return New StaticWrapper(id, node)
                Case "Progress" : Return New ProgressWrapper(id, node)
                Case "List" : Return New ListWrapper(id, node)
                Case Else : Return New ControlWrapper(id, node)
            End Select
        End Function

        ''' <summary>A player's act on the control: the host program's click, check, choose, type or select.</summary>
        Friend Overridable Sub Act(verb As String, arg As String)
            Throw New InvalidOperationException(Name & " takes no " & verb)
        End Sub

        ''' <summary>The control's state, as the host program's show prints it.</summary>
        Friend Overridable Function Describe() As String
            Return Name & " (" & Id & ")"
        End Function
    End Class

    Public Class PushButtonWrapper
        Inherits ControlWrapper
        Public Property Text As String
        Public Event Click As EventHandler(Of ControlEventArgs)

        Friend Sub New(id As Integer, node As XmlElement)
            MyBase.New(id, node)
            Text = node.GetAttribute("text")
        End Sub

        Friend Overrides Sub Act(verb As String, arg As String)
            If verb <> "click" Then MyBase.Act(verb, arg)
            RaiseEvent Click(Me, New ControlEventArgs(Id))
        End Sub

        Friend Overrides Function Describe() As String
            Return MyBase.Describe() & ": " & Text
        End Function
    End Class

    ''' <summary>An image button: a background icon, a matte colour and overlay images.</summary>
    Public Class ButtonWrapper
        Inherits ControlWrapper
        Public Property Matte As Color
        Public Property Background As Integer
        Private Images As Integer() = {0, 0, 0}
        Public Event Click As EventHandler(Of ControlEventArgs)

        Friend Sub New(id As Integer, node As XmlElement)
            MyBase.New(id, node)
        End Sub

        Public Sub SetImages(moduleHandle As Integer, released As Integer, pressed As Integer)
            Images = New Integer() {moduleHandle, released, pressed}
        End Sub

        Friend Overrides Sub Act(verb As String, arg As String)
            If verb <> "click" Then MyBase.Act(verb, arg)
            RaiseEvent Click(Me, New ControlEventArgs(Id))
        End Sub

        Friend Overrides Function Describe() As String
            Return String.Format("{0}: background 0x{1:X}, images 0x{2:X} 0x{3:X}, matte {4}", MyBase.Describe(), Background, Images(1), Images(2), Matte.Name)
        End Function
    End Class

    Public Class CheckBoxWrapper
        Inherits ControlWrapper
        Public Property Checked As Boolean
        Public Property Text As String
        Public Event Change As EventHandler(Of CheckBoxChangeEventArgs)

        Friend Sub New(id As Integer, node As XmlElement)
            MyBase.New(id, node)
            Text = node.GetAttribute("text")
        End Sub

        Friend Overrides Sub Act(verb As String, arg As String)
            If verb <> "check" OrElse (arg <> "on" AndAlso arg <> "off") Then MyBase.Act(verb, arg)
            Checked = (arg = "on")
            RaiseEvent Change(Me, New CheckBoxChangeEventArgs(Id, Checked))
        End Sub

        Friend Overrides Function Describe() As String
            Return MyBase.Describe() & ": " & If(Checked, "on", "off")
        End Function
    End Class

    ''' <summary>A drop-down list: each entry has its text and its data.</summary>
    Public Class ChoiceWrapper
        Inherits ControlWrapper
        Private ReadOnly Texts As New List(Of String)
        Public ReadOnly Property Data As New List(Of Object)
        ''' <summary>
        ''' Selected is not checked against Count when code sets it; Clear puts it back to -1.
        ''' </summary>
        Public Property Selected As Integer = -1
        Public Event Change As EventHandler(Of IndexChangeEventArgs)

        Friend Sub New(id As Integer, node As XmlElement)
            MyBase.New(id, node)
        End Sub

        Public Sub Add(text As String, value As Object)
            Texts.Add(text)
            Data.Add(value)
        End Sub

        Public Sub Clear()
            Texts.Clear()
            Data.Clear()
            Selected = -1
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Texts.Count
            End Get
        End Property

        Friend Overrides Sub Act(verb As String, arg As String)
            Dim index As Integer
            If verb <> "choose" OrElse Not Integer.TryParse(arg, index) OrElse index < 0 OrElse index >= Count Then MyBase.Act(verb, arg)
            Selected = index
            RaiseEvent Change(Me, New IndexChangeEventArgs(Id, index))
        End Sub

        Friend Overrides Function Describe() As String
            Dim text As New System.Text.StringBuilder(MyBase.Describe() & ": selected " & Selected)
            For i As Integer = 0 To Count - 1
                text.AppendLine().AppendFormat("  {0}: {1} = {2}", i, Texts(i), Data(i))
            Next
            Return text.ToString()
        End Function
    End Class

    Public Class TextBoxWrapper
        Inherits ControlWrapper
        Public Property Text As String = ""
        Public Event [End] As EventHandler(Of TextBoxEndEventArgs)

        Friend Sub New(id As Integer, node As XmlElement)
            MyBase.New(id, node)
        End Sub

        Friend Overrides Sub Act(verb As String, arg As String)
            If verb <> "type" Then MyBase.Act(verb, arg)
            Text = arg
            RaiseEvent [End](Me, New TextBoxEndEventArgs(Id))
        End Sub

        Friend Overrides Function Describe() As String
            Return MyBase.Describe() & ": " & Text
        End Function
    End Class

    Public Class StaticWrapper
        Inherits ControlWrapper
        Public Property Text As String = ""

        Friend Sub New(id As Integer, node As XmlElement)
            MyBase.New(id, node)
            Text = node.GetAttribute("text")
        End Sub

        Friend Overrides Function Describe() As String
            Return MyBase.Describe() & ": " & Text
        End Function
    End Class

    Public Class ProgressWrapper
        Inherits ControlWrapper
        Public Property Value As Integer
        Public Property MaxValue As Integer
        Public Property PostText As String = ""

        Friend Sub New(id As Integer, node As XmlElement)
            MyBase.New(id, node)
        End Sub

        Friend Overrides Function Describe() As String
            Return String.Format("{0}: {1}{2} (max {3})", MyBase.Describe(), Value, PostText, MaxValue)
        End Function
    End Class

    ''' <summary>A list whose rows hold one cell per column; a cell holds sub-items 0 (text, check) and 1 (icon).</summary>
    Public Class ListWrapper
        Inherits ControlWrapper
        Private ReadOnly Columns As Integer
        Private ReadOnly Rows As New List(Of ListRow)
        Public Event Selected As EventHandler(Of ListSelectEventArgs)

        Friend Sub New(id As Integer, node As XmlElement)
            MyBase.New(id, node)
            Columns = node.SelectNodes("column").Count
        End Sub

        Public Function Add() As ListRow
            Dim row As New ListRow(Columns)
            Rows.Add(row)
            Return row
        End Function

        Default Public ReadOnly Property Item(row As Integer) As ListRow
            Get
                Return Rows(row)
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Sub Clear()
            Rows.Clear()
        End Sub

        Friend Overrides Sub Act(verb As String, arg As String)
            Dim row As Integer
            ' Selecting a row raises Selected but stores no selected row, so nothing here can read
            ' back which row was chosen.
            If verb <> "select" OrElse Not Integer.TryParse(arg, row) OrElse row < 0 OrElse row >= RowCount Then MyBase.Act(verb, arg)
            RaiseEvent Selected(Me, New ListSelectEventArgs(Id, row))
        End Sub

        Friend Overrides Function Describe() As String
            Dim text As New System.Text.StringBuilder(MyBase.Describe() & ": " & RowCount & " rows")
            For r As Integer = 0 To RowCount - 1
                text.AppendLine().Append("  " & r & ":")
                For c As Integer = 0 To Columns - 1
                    text.Append(If(c = 0, " ", " | ") & Rows(r)(c).ToString())
                Next
            Next
            Return text.ToString()
        End Function
    End Class

    Public Class ListRow
        Private ReadOnly Cells As ListColumn()

        Friend Sub New(columns As Integer)
            Cells = New ListColumn(columns - 1) {}
            For i As Integer = 0 To columns - 1
                Cells(i) = New ListColumn
            Next
        End Sub

        Default Public ReadOnly Property Item(column As Integer) As ListColumn
            Get
                Return Cells(column)
            End Get
        End Property
    End Class

    Public Class ListColumn
        ''' <summary>
        ''' Every cell holds exactly two sub-items whatever its column's kind, so sub-item 2 or
        ''' higher throws an IndexOutOfRangeException. ToString shows the icon in place of the text
        ''' once sub-item 1 is set.
        ''' </summary>
        Private ReadOnly Values As Object() = {Nothing, Nothing}

        Default Public Property Item(subItem As Integer) As Object
            Get
                Return Values(subItem)
            End Get
            Set(value As Object)
                Values(subItem) = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            If Values(1) IsNot Nothing Then Return String.Format("icon 0x{0:X}", Convert.ToInt64(Values(1)))
            Return Convert.ToString(Values(0))
        End Function
    End Class

End Namespace
