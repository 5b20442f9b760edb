' Holds chat help commands in one list shared by every HelpData instance. Load deserializes an
' embedded XML resource, and the commands it reads are written into that shared list. GetByID then
' searches the list by command text.
Imports System.Xml.Serialization
<Serializable(), XmlTypeAttribute("helpdata")> _
Public NotInheritable Class HelpData
    Private Shared mCommands As List(Of ChatHelpCmd)
    Private Shared [this] As New HelpData

    <XmlArray("helpcommands"), XmlArrayItem("command", GetType(ChatHelpCmd))> _
    Public Property Commands() As List(Of ChatHelpCmd)
        Get
            Return mCommands
        End Get
        Set(ByVal Value As List(Of ChatHelpCmd))
            mCommands = Value
        End Set
    End Property

    ''' <summary>
    ''' Linear search: the first command whose text equals CommandText wins, and Nothing is returned
    ''' when none match.
    ''' </summary>
    Friend Function GetByID(ByVal CommandText As String) As ChatHelpCmd
        For Each i As ChatHelpCmd In mCommands
            If i.Command = CommandText Then
                Return i
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Fills the shared list from HelpData.xml, which is embedded in the plug-in.
    ''' </summary>
    Friend Sub Load()
        Dim serializer As New XmlSerializer(GetType(HelpData))
        Using stream As System.IO.Stream = GetType(HelpData).Assembly.GetManifestResourceStream("ImpInventory.HelpData.xml")
            ' The returned object is discarded, because its only needed effect is the filled
            ' shared list.
            serializer.Deserialize(stream)
        End Using
    End Sub

    ''' <summary>
    ''' Each new instance, including the one Load's serializer creates, replaces the shared list
    ''' with an empty one.
    ''' </summary>
    Public Sub New()
        mCommands = New List(Of ChatHelpCmd)
    End Sub
End Class
