' One help line for XML serialization: the colour number is stored as an attribute and the line's
' text as the element's content.
Imports System.Xml.Serialization
Public Class ChatHelpLine
    Private mColour As Integer = 0
    Private mText As String = ""

    <XmlAttribute("colour")> _
    Public Property Colour() As Integer
        Get
            Return mColour
        End Get
        Set(ByVal Value As Integer)
            mColour = Value
        End Set
    End Property

    <XmlText()> _
    Public Property Text() As String
        Get
            Return mText
        End Get
        Set(ByVal Value As String)
            mText = Value
        End Set
    End Property
End Class
