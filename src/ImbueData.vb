' Maps numeric imbue keys to full and short display names. The names are read from an embedded XML
' resource into a list shared by all ImbueData instances. Load fills that list, and GetByID looks
' up an entry by key.
Imports System.Xml.Serialization
Public Class Imbue
    <XmlAttribute()> _
    Public Key As Integer
    <XmlText()> _
    Public Name As String
    <XmlAttribute()> _
    Public NameShort As String
End Class

<Serializable()> _
Public NotInheritable Class ImbueData
    Private Shared mImbues As List(Of Imbue)

    Private Shared [this] As New ImbueData

    <XmlArray()> _
    <XmlArrayItem("Imbue", GetType(Imbue))> _
    Public Property Imbues() As List(Of Imbue)
        Get
            Return mImbues
        End Get
        Set(Value As List(Of Imbue))
            mImbues = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first Imbue whose Key matches, or Nothing if none match.
    ''' </summary>
    Public Function GetByID(ByVal ID As Integer) As Imbue
        For Each i As Imbue In mImbues
            If i.Key = ID Then
                Return i
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Fills the shared list from ImbueData.xml, which is embedded in the plug-in.
    ''' </summary>
    Public Sub Load()
        Dim serializer As New XmlSerializer(GetType(ImbueData))
        Using stream As System.IO.Stream = GetType(ImbueData).Assembly.GetManifestResourceStream("ImpInventory.ImbueData.xml")
            ' The deserialized instance is not kept; the entries it reads end up in the shared
            ' list.
            serializer.Deserialize(stream)
        End Using
    End Sub

    Public Sub New()
        ' Every new instance, including the one Load's serializer builds, resets the shared list
        ' to empty before it is filled.
        mImbues = New List(Of Imbue)
    End Sub
End Class
