' XML-serializable help entry: the command text is written as a "text" attribute and its help
' lines go under a "helptext" element, with one "line" element per ChatHelpLine.
Imports System.Xml.Serialization
Public Class ChatHelpCmd
    Private mCommand As String = ""
    Private mHelpText As List(Of ChatHelpLine)

    <XmlAttribute("text")> _
    Public Property Command() As String
        Get
            Return mCommand
        End Get
        Set(ByVal Value As String)
            mCommand = Value
        End Set
    End Property

    <XmlArray("helptext"), XmlArrayItem("line", GetType(ChatHelpLine))> _
    Public Property HelpText() As List(Of ChatHelpLine)
        Get
            Return mHelpText
        End Get
        Set(ByVal Value As List(Of ChatHelpLine))
            mHelpText = Value
        End Set
    End Property

    Public Sub New()
        ' Starts with an empty list, so lines can be added without a null check.
        HelpText = New List(Of ChatHelpLine)
    End Sub
End Class
