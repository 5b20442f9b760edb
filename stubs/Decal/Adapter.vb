' Stand-in for Decal.Adapter, the host library that the Decal add-on host hands a plug-in.
' This machine has no Decal, no game client and no game server: this is a plain replacement,
' written from what ImpInventory calls, that starts a plug-in the way the host does.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Decal.Adapter.Wrappers
Imports Decal.Filters

Namespace Decal.Adapter

    <AttributeUsage(AttributeTargets.Class)>
    Public Class FriendlyNameAttribute
        Inherits Attribute
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class WireUpControlEventsAttribute
        Inherits Attribute
    End Class

    ''' <summary>The embedded resource that holds the plug-in's main view.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class ViewAttribute
        Inherits Attribute
        Public ReadOnly Property Resource As String
        Public Sub New(resource As String)
            Me.Resource = resource
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Field)>
    Public Class ControlReferenceAttribute
        Inherits Attribute
        Public ReadOnly Property Control As String
        Public Sub New(control As String)
            Me.Control = control
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public Class ControlEventAttribute
        Inherits Attribute
        Public ReadOnly Property Control As String
        Public ReadOnly Property EventName As String
        Public Sub New(control As String, eventName As String)
            Me.Control = control
            Me.EventName = eventName
        End Sub
    End Class

    Public Class ControlEventArgs
        Inherits EventArgs
        Public ReadOnly Property Id As Integer
        Public Sub New(id As Integer)
            Me.Id = id
        End Sub
    End Class

    Public Class CheckBoxChangeEventArgs
        Inherits ControlEventArgs
        Public ReadOnly Property Checked As Boolean
        Public Sub New(id As Integer, checked As Boolean)
            MyBase.New(id)
            Me.Checked = checked
        End Sub
    End Class

    Public Class IndexChangeEventArgs
        Inherits ControlEventArgs
        Public ReadOnly Property Index As Integer
        Public Sub New(id As Integer, index As Integer)
            MyBase.New(id)
            Me.Index = index
        End Sub
    End Class

    Public Class TextBoxEndEventArgs
        Inherits ControlEventArgs
        Public Sub New(id As Integer)
            MyBase.New(id)
        End Sub
    End Class

    Public Class ListSelectEventArgs
        Inherits ControlEventArgs
        ''' <summary>
        ''' Decal's ListSelectEventArgs also carries the column that was clicked, but this stub
        ''' carries only the row, so a handler here can tell rows apart but not columns.
        ''' </summary>
        Public ReadOnly Property Row As Integer
        Public Sub New(id As Integer, row As Integer)
            MyBase.New(id)
            Me.Row = row
        End Sub
    End Class

    ''' <summary>A line typed into the chat box; a handler that sets Eat keeps it out of chat.</summary>
    Public Class ChatParserInterceptEventArgs
        Inherits EventArgs
        Public ReadOnly Property Text As String
        Public Property Eat As Boolean
        Public Sub New(text As String)
            Me.Text = text
        End Sub
    End Class

    Public Class CoreManager
        Public ReadOnly Property WorldFilter As New WorldFilter
        Public ReadOnly Property CharacterFilter As New CharacterFilter
        Friend ReadOnly FileService As New FileService

        Public Function Filter(Of T As Class)() As T
            Return TryCast(FileService, T)
        End Function
    End Class

    ''' <summary>
    ''' The base class of a plug-in. Start does for it what the host does: load the view named by
    ''' the View attribute, fill the ControlReference fields, bind the ControlEvent methods, then
    ''' call Startup.
    ''' </summary>
    Public MustInherit Class PluginBase
        Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

        Protected ReadOnly Property Host As PluginHost
        Protected ReadOnly Property Core As CoreManager
        Protected ReadOnly Property Path As String
        Protected ReadOnly Property DefaultView As ViewWrapper

        Public Event CommandLineText As EventHandler(Of ChatParserInterceptEventArgs)

        Protected MustOverride Sub Startup()
        Protected MustOverride Sub Shutdown()

        Friend Sub Start(host As PluginHost, core As CoreManager)
            Dim plugType As Type = Me.GetType()
            _Host = host
            _Core = core
            _Path = IO.Path.GetDirectoryName(plugType.Assembly.Location)
            host.PluginAssembly = plugType.Assembly

            Dim view = CType(Attribute.GetCustomAttribute(plugType, GetType(ViewAttribute)), ViewAttribute)
            If view IsNot Nothing Then _DefaultView = host.LoadViewResource(view.Resource)

            If _DefaultView IsNot Nothing Then
                ' A WithEvents field is set through its property, so that its Handles clauses bind.
                For Each field As FieldInfo In plugType.GetFields(Members)
                    Dim ref = CType(Attribute.GetCustomAttribute(field, GetType(ControlReferenceAttribute)), ControlReferenceAttribute)
                    If ref Is Nothing Then Continue For
                    Dim through = CType(Attribute.GetCustomAttribute(field, GetType(AccessedThroughPropertyAttribute)), AccessedThroughPropertyAttribute)
                    If through Is Nothing Then
                        field.SetValue(Me, _DefaultView.Controls(ref.Control))
                    Else
                        plugType.GetProperty(through.PropertyName, Members).SetValue(Me, _DefaultView.Controls(ref.Control), Nothing)
                    End If
                Next

                If Attribute.IsDefined(plugType, GetType(WireUpControlEventsAttribute)) Then
                    For Each method As MethodInfo In plugType.GetMethods(Members)
                        For Each bind As ControlEventAttribute In method.GetCustomAttributes(GetType(ControlEventAttribute), False)
                            Dim ctrl = _DefaultView.Controls(bind.Control)
                            If ctrl Is Nothing Then Continue For
                            Dim ev As EventInfo = ctrl.GetType().GetEvent(bind.EventName)
                            ev.AddEventHandler(ctrl, [Delegate].CreateDelegate(ev.EventHandlerType, Me, method))
                        Next
                    Next
                End If
            End If
            Startup()
        End Sub

        Friend Sub [Stop]()
            Shutdown()
            If _DefaultView IsNot Nothing Then _DefaultView.Dispose()
        End Sub

        ''' <summary>Returns True when the plug-in ate the line.</summary>
        Friend Function TypeCommand(text As String) As Boolean
            Dim e As New ChatParserInterceptEventArgs(text)
            RaiseEvent CommandLineText(Me, e)
            Return e.Eat
        End Function
    End Class

End Namespace

Namespace Decal.Adapter.Wrappers

    Public Class PluginHost
        Public ReadOnly Property Actions As HooksWrapper
        Friend ReadOnly Views As New List(Of ViewWrapper)
        Friend PluginAssembly As Assembly

        Friend Sub New(actions As HooksWrapper)
            Me.Actions = actions
        End Sub

        ''' <summary>Loads a view from the plug-in assembly's embedded resources.</summary>
        Public Function LoadViewResource(resource As String) As ViewWrapper
            Using stream As Stream = PluginAssembly.GetManifestResourceStream(resource)
                If stream Is Nothing Then Throw New FileNotFoundException("No view resource " & resource)
                Dim doc As New XmlDocument
                doc.Load(stream)
                Dim view As New ViewWrapper(Me, doc)
                Views.Add(view)
                Return view
            End Using
        End Function
    End Class

    ''' <summary>
    ''' The client's actions. Chat is printed; an identify request waits until the game server
    ''' stand-in answers it (the host program's "reply").
    ''' </summary>
    Public Class HooksWrapper
        Friend Output As TextWriter
        Friend ReadOnly Pending As New Queue(Of Integer)
        Friend Opened As Integer

        Friend Sub New(output As TextWriter)
            Me.Output = output
        End Sub

        Public ReadOnly Property OpenedContainer As Integer
            Get
                Return Opened
            End Get
        End Property

        Public Sub AddChatText(text As String, colour As Integer, window As Integer)
            Output.WriteLine("chat(window {0}, colour {1}): {2}", window, colour, text)
        End Sub

        Public Sub RequestId(id As Integer)
            ' The id is only queued, and the plug-in gets no IdentReceived change until the host
            ' program's reply command takes it off the queue. In Decal the request goes to the
            ' game server, which answers on its own.
            Pending.Enqueue(id)
        End Sub
    End Class

End Namespace
