''' <summary>
''' Keeps the program's user settings in properties whose backing fields are Shared, so every
''' ObjSettings instance reads and writes the same values. The constructor resets all of those
''' shared fields to their defaults, so creating any new instance overwrites the values then in
''' effect. That includes the instance built for the static field and the one XmlSerializer builds.
''' Save writes the shared values to an XML file through XmlSerializer, and Load reads them back.
''' Load relies on the deserializer assigning each public property, which puts the file's values
''' into the shared fields even though the deserialized object is thrown away.
''' </summary>
<Serializable()> Public NotInheritable Class ObjSettings
    'this object is saved to a file

    Private Shared mErrorLevel As TraceLevel
    ''' <summary>
    ''' The getter and setter are instance members but use a Shared field, so setting ErrorLevel on
    ''' one instance changes it for all of them. XmlSerializer includes it because it is a public
    ''' read/write property.
    ''' </summary>
    Public Property ErrorLevel() As TraceLevel
        Get
            Return mErrorLevel
        End Get
        Set(ByVal Value As TraceLevel)
            mErrorLevel = Value
        End Set
    End Property

    Private Shared mChatOutput As Boolean
    Public Property ChatOutput() As Boolean
        Get
            Return mChatOutput
        End Get
        Set(ByVal Value As Boolean)
            mChatOutput = Value
        End Set
    End Property

    ''' <summary>
    ''' The Byte type limits the stored value to the range 0 through 255, and the constructor starts
    ''' it at 1.
    ''' </summary>
    Private Shared mChatWindow As Byte
    Public Property ChatWindow() As Byte
        Get
            Return mChatWindow
        End Get
        Set(ByVal Value As Byte)
            mChatWindow = Value
        End Set
    End Property

    Private Shared mChatColour As Byte
    Public Property ChatColour() As Byte
        Get
            Return mChatColour
        End Get
        Set(ByVal Value As Byte)
            mChatColour = Value
        End Set
    End Property

    Private Shared mIDSmartScan As Boolean
    Public Property IDSmartScan() As Boolean
        Get
            Return mIDSmartScan
        End Get
        Set(ByVal Value As Boolean)
            mIDSmartScan = Value
        End Set
    End Property

    Private Shared mIDToChat As Boolean
    Public Property IDToChat() As Boolean
        Get
            Return mIDToChat
        End Get
        Set(ByVal Value As Boolean)
            mIDToChat = Value
        End Set
    End Property

    Private Shared mIDToClipboard As Boolean
    Public Property IDToClipboard() As Boolean
        Get
            Return mIDToClipboard
        End Get
        Set(ByVal Value As Boolean)
            mIDToClipboard = Value
        End Set
    End Property

    Private Shared mIDActualData As Boolean
    Public Property IDActualData() As Boolean
        Get
            Return mIDActualData
        End Get
        Set(ByVal Value As Boolean)
            mIDActualData = Value
        End Set
    End Property

    Private Shared mSearchIncludeChests As Boolean
    Public Property SearchIncludeChests() As Boolean
        Get
            Return mSearchIncludeChests
        End Get
        Set(ByVal Value As Boolean)
            mSearchIncludeChests = Value
        End Set
    End Property

    Private Shared mSearchFilterServer As Boolean
    Public Property SearchFilterServer() As Boolean
        Get
            Return mSearchFilterServer
        End Get
        Set(ByVal Value As Boolean)
            mSearchFilterServer = Value
        End Set
    End Property

    Private Shared mSearchFilterFullID As Boolean
    Public Property SearchFilterFullID() As Boolean
        Get
            Return mSearchFilterFullID
        End Get
        Set(ByVal Value As Boolean)
            mSearchFilterFullID = Value
        End Set
    End Property

    Private Shared mSearchClearList As Boolean
    Public Property SearchClearList() As Boolean
        Get
            Return mSearchClearList
        End Get
        Set(ByVal Value As Boolean)
            mSearchClearList = Value
        End Set
    End Property

    Private Shared mSearchName As Boolean
    Public Property SearchName() As Boolean
        Get
            Return mSearchName
        End Get
        Set(ByVal Value As Boolean)
            mSearchName = Value
        End Set
    End Property

    Private Shared mSearchDescription As Boolean
    Public Property SearchDescription() As Boolean
        Get
            Return mSearchDescription
        End Get
        Set(ByVal Value As Boolean)
            mSearchDescription = Value
        End Set
    End Property

    Private Shared mSearchSpells As Boolean
    Public Property SearchSpells() As Boolean
        Get
            Return mSearchSpells
        End Get
        Set(ByVal Value As Boolean)
            mSearchSpells = Value
        End Set
    End Property

    Private Shared mSaveOnID As Boolean
    Public Property SaveOnID() As Boolean
        Get
            Return mSaveOnID
        End Get
        Set(ByVal Value As Boolean)
            mSaveOnID = Value
        End Set
    End Property

    Private Shared mSavePrefixServer As Boolean
    Public Property SavePrefixServer() As Boolean
        Get
            Return mSavePrefixServer
        End Get
        Set(ByVal Value As Boolean)
            mSavePrefixServer = Value
        End Set
    End Property

    Private Shared mSaveSuffixType As Boolean
    Public Property SaveSuffixType() As Boolean
        Get
            Return mSaveSuffixType
        End Get
        Set(ByVal Value As Boolean)
            mSaveSuffixType = Value
        End Set
    End Property

    Private Shared mSaveTextFormat As Boolean
    Public Property SaveTextFormat() As Boolean
        Get
            Return mSaveTextFormat
        End Get
        Set(ByVal Value As Boolean)
            mSaveTextFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' The directory string is stored and persisted exactly as assigned, with no check here that
    ''' the path exists.
    ''' </summary>
    Private Shared mSaveDirectory As String
    Public Property SaveDirectory() As String
        Get
            Return mSaveDirectory
        End Get
        Set(ByVal Value As String)
            mSaveDirectory = Value
        End Set
    End Property

    Private Shared mSaveXMLFormat As Boolean
    Public Property SaveXMLFormat() As Boolean
        Get
            Return mSaveXMLFormat
        End Get
        Set(ByVal Value As Boolean)
            mSaveXMLFormat = Value
        End Set
    End Property

    Private Shared mSaveHTMLFormat As Boolean
    Public Property SaveHTMLFormat() As Boolean
        Get
            Return mSaveHTMLFormat
        End Get
        Set(ByVal Value As Boolean)
            mSaveHTMLFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Both XSLT settings are plain strings saved and loaded as-is, and both start empty after
    ''' construction.
    ''' </summary>
    Private Shared mSaveXSLTHtml As String
    Public Property SaveXSLTHtml() As String
        Get
            Return mSaveXSLTHtml
        End Get
        Set(ByVal Value As String)
            mSaveXSLTHtml = Value
        End Set
    End Property

    Private Shared mSaveXSLTText As String
    Public Property SaveXSLTText() As String
        Get
            Return mSaveXSLTText
        End Get
        Set(ByVal Value As String)
            mSaveXSLTText = Value
        End Set
    End Property

    Private Shared mSaveViewPosition As Boolean
    Public Property SaveViewPosition() As Boolean
        Get
            Return mSaveViewPosition
        End Get
        Set(ByVal Value As Boolean)
            mSaveViewPosition = Value
        End Set
    End Property

    ''' <summary>
    ''' MainViewTop and MainViewLeft are plain integers carried across runs by Save and Load, and
    ''' the constructor starts both at -1.
    ''' </summary>
    Private Shared mMainViewTop As Integer
    Public Property MainViewTop() As Integer
        Get
            Return mMainViewTop
        End Get
        Set(ByVal Value As Integer)
            mMainViewTop = Value
        End Set
    End Property

    Private Shared mMainViewLeft As Integer
    Public Property MainViewLeft() As Integer
        Get
            Return mMainViewLeft
        End Get
        Set(ByVal Value As Integer)
            mMainViewLeft = Value
        End Set
    End Property

    ''' <summary>
    ''' Initializing this shared field runs the constructor the first time the type is used, so the
    ''' shared fields hold their defaults before any property is read.
    ''' </summary>
    Private Shared this As ObjSettings = New ObjSettings()

    ''' <summary>
    ''' Each assignment here writes shared state, so every call to New resets all settings to these
    ''' defaults. That includes the call XmlSerializer makes inside Load.
    ''' </summary>
    Public Sub New()
        mErrorLevel = TraceLevel.Verbose
        mChatOutput = True
        mChatWindow = 1
        mChatColour = 14
        mIDSmartScan = True
        mIDToChat = True
        mIDToClipboard = True
        mIDActualData = True
        mSearchIncludeChests = True
        mSearchFilterServer = True
        mSearchFilterFullID = True
        mSearchClearList = True
        mSearchName = True
        mSearchDescription = False
        mSearchSpells = False
        mSaveOnID = False
        mSavePrefixServer = True
        mSaveSuffixType = True
        mSaveTextFormat = True
        mSaveDirectory = ""
        mSaveXMLFormat = True
        mSaveHTMLFormat = False
        mSaveXSLTHtml = ""
        mSaveXSLTText = ""
        mSaveViewPosition = False
        mMainViewTop = -1
        mMainViewLeft = -1
    End Sub

    ''' <summary>
    ''' Reads the settings file into the shared values. A missing file keeps the defaults.
    ''' </summary>
    Public Sub Load(ByVal fileName As String)
        ' When the file does not exist nothing is changed. The shared values stay as they were,
        ' which are the defaults only if nothing earlier has assigned them.
        If System.IO.File.Exists(fileName) Then
            ' The serializer is built for ObjSettings, so it maps the XML elements onto this
            ' class's public properties by name.
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(ObjSettings))
            Using reader As New System.IO.StreamReader(fileName)
                ' Deserialize first creates a fresh ObjSettings through the parameterless
                ' constructor, which resets every shared field to its default. It then assigns
                ' each property found in the file, so a setting missing from the file ends at its
                ' default rather than its earlier value. The returned object is discarded because
                ' the values already sit in the shared fields. A malformed file makes Deserialize
                ' throw InvalidOperationException, which propagates out of Load.
                serializer.Deserialize(reader)
            End Using
        End If
    End Sub

    Public Sub Save(ByVal fileName As String)
        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(ObjSettings))
        ' StreamWriter creates the file or overwrites an existing one, and Using closes it even if
        ' Serialize throws.
        Using writer As New System.IO.StreamWriter(fileName)
            ' Serializing Me writes the shared values, so the output is the same whichever
            ' instance calls Save.
            serializer.Serialize(writer, Me)
        End Using
    End Sub

End Class
