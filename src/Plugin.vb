' Runs an in-game inventory viewer that identifies items, lists them, and saves or searches the
' results as XML, HTML and text files. Startup loads settings and binds the view's controls, and
' login records the character and maps its side packs into nine toggle slots. A scan fills a queue
' of item ids and asks the server to identify the first one. The world filter's ident events then
' take items off that queue one at a time until it empties, when the results may be saved. The
' item document held by ItemDisplay is the state that the list, sort, search, load and save paths
' share, while the settings object holds every persisted option.
Imports System.IO
Imports System.Xml

Imports System.Xml.Xsl
Imports System.Xml.XPath

Imports System.Runtime.InteropServices

Imports Decal.Interop.Controls
Imports Decal.Filters
Imports Decal.Adapter
Imports Decal.Adapter.Wrappers

''' <summary>
''' The class is the plugin entry point. Its view comes from the embedded ImpViewer layout, and the
''' fields marked ControlReference and the methods marked ControlEvent are bound to that view's
''' controls by name.
''' </summary>
<FriendlyName("Imp Inventory"), _
WireUpControlEvents(), _
View("ImpInventory.ImpViewer.xml"), _
Guid("006D1FA0-DDB5-42bc-9DAA-6D1DC696712E")> _
Public Class Plugin
    Inherits PluginBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Selects how BeginScan builds its queue. Only the full chat command starts eFull; the start
    ''' button chooses among the other three from the scan mode checkboxes.
    ''' </summary>
    Private Enum eScanType
        eType = 1
        ePack = 2
        eChest = 3
        eFull = 4
    End Enum

#Region "Events"
    ''' <summary>
    ''' ACWorld and ACCharacter feed the login and world handlers near the end of the class. ACHooks
    ''' is used to request identification, read the opened container and write chat.
    ''' </summary>
    Private WithEvents ACWorld As WorldFilter
    Private WithEvents ACCharacter As CharacterFilter
    Private WithEvents ACHooks As HooksWrapper

#End Region

#Region "Initialize"
    ''' <summary>
    ''' Gates every world-event handler and UpdatePacks, because the pack slots need the character
    ''' id and the inventory, which are read only after login completes.
    ''' </summary>
    Private LoginComplete As Boolean = False
    ''' <summary>
    ''' True from the first RequestId until the queue empties or is cancelled. BeginScan will not
    ''' start while it is set, and ident events are matched against the queue only while it is set.
    ''' </summary>
    Private ProccessingID As Boolean = False
    ''' <summary>
    ''' Set each time a scan starts sending identification requests.
    ''' </summary>
    Private ProccessingStart As DateTime = DateTime.Now
    ''' <summary>
    ''' The container that was open when a chest scan began. It names the saved file and decides
    ''' which items are filed as slot 99.
    ''' </summary>
    Private ChestID As Integer = 0
    ''' <summary>
    ''' Ids awaiting identification, in request order. The head is the id most recently sent to
    ''' RequestId, because a request goes out only for the head, after each dequeue.
    ''' </summary>
    Private IDQueue As New QueueList(Of Integer)
    ''' <summary>
    ''' Total shown in the progress label: the ids queued plus the rows already listed when the scan
    ''' started.
    ''' </summary>
    Private IDCount As Integer = 0

    ''' <summary>
    ''' A shared browse dialog. Before opening it, callers set impGlobals.DialogPath to the folder
    ''' it should start in.
    ''' </summary>
    Private FileOpenDialog As New FileOpenView
    ''' <summary>
    ''' Declaring (8) gives nine slots, 0 to 8. Slot 0 is the main backpack, and slots 1 to 8 are
    ''' the side packs that UpdatePacks places.
    ''' </summary>
    Private tglPacks(8) As StructPackScan
    ''' <summary>
    ''' Declaring (9) gives ten type toggles, 0 to 9. Each pairs a button with a category mask, and
    ''' BuildIDMask ORs the masks together.
    ''' </summary>
    Private tglTypes(9) As StructTypeScan

#Region "Decal Controls"
#Region "List"
    <ControlReference("lblListCnt")> Private lblListCnt As StaticWrapper
    <ControlReference("prgActionMeter")> Private prgActionMeter As ProgressWrapper
    ''' <summary>
    ''' Each row holds the item id in column 1, the icon in column 2, the name in column 3 and the
    ''' category in column 4. onListItems reads the id back from column 1.
    ''' </summary>
    <ControlReference("listItems")> Private WithEvents listItems As ListWrapper
#End Region

#Region "Displays"
    <ControlReference("txtSaveXML")> Private txtSaveXML As TextBoxWrapper
    ''' <summary>
    ''' The item data is the file name, or ALL for the first entry. The text shown is the trimmed
    ''' form that SetupSearchList builds.
    ''' </summary>
    <ControlReference("cmbSearchXML")> Private cmbSearchXML As ChoiceWrapper
#End Region

#Region "Options"
#Region "Main"
    <ControlReference("txtSearch")> Private WithEvents txtSearch As TextBoxWrapper

    <ControlReference("chkItemTrade")> Private WithEvents chkItemTrade As CheckBoxWrapper

    <ControlReference("chkPackScan")> Private WithEvents chkPackScan As CheckBoxWrapper
    <ControlReference("chkChestScan")> Private WithEvents chkChestScan As CheckBoxWrapper
    <ControlReference("chkTypeScan")> Private WithEvents chkTypeScan As CheckBoxWrapper
#End Region

#Region "View"
    <ControlReference("cmbChatWindow")> Private WithEvents cmbChatWindow As ChoiceWrapper
    <ControlReference("cmbHtmlXSLT")> Private WithEvents cmbHtmlXSLT As ChoiceWrapper
    <ControlReference("cmbTextXSLT")> Private WithEvents cmbTextXSLT As ChoiceWrapper
    <ControlReference("cmbPostXML")> Private WithEvents cmbPostXML As ChoiceWrapper
#End Region

#Region "Save"
    ''' <summary>
    ''' Mirrors SaveDirectory. onSaveDirEnd and UpdateFilePath keep the box and the setting in step.
    ''' </summary>
    <ControlReference("txtSaveDir")> Private WithEvents txtSaveDir As TextBoxWrapper
#End Region
#End Region
#End Region
#End Region

    ''' <summary>
    ''' Settings are created and loaded first, because every trace call below reads ErrorLevel from
    ''' them. An exception anywhere skips the rest of the setup and is only traced.
    ''' </summary>
    Protected Overrides Sub Startup()
        Trace.WriteLine("Startup - Begin")
        Try
            impGlobals.self = Me
            impGlobals.myHost = Host
            ' The trailing backslash lets later code append file and folder names directly to
            ' myPath.
            impGlobals.myPath = Path & "\"

            'Load in Settings from save file
            impGlobals.impSettings = New ObjSettings

            Trace.WriteLine("Load Settings - " & impGlobals.myPath & "ImpSettings.XML")
            impGlobals.impSettings.Load(impGlobals.myPath & "ImpSettings.XML")
            'Temporary Fix until error levels are added
            impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose

            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Startup - Directories")
            ' An empty saved directory is replaced by "Saved Files" under the plugin path and
            ' written back, so the next settings save keeps it. A plugin path of C:\P\ gives
            ' C:\P\Saved Files\.
            If Not impGlobals.impSettings.SaveDirectory = "" Then
                impGlobals.DialogPath = impGlobals.impSettings.SaveDirectory
            Else
                impGlobals.DialogPath = impGlobals.myPath & "Saved Files\"
                impGlobals.impSettings.SaveDirectory = impGlobals.DialogPath
            End If
            ' The search folder starts at the save folder. Only UpdateFilePath changes it
            ' afterwards, and it is never written to settings.
            impGlobals.SearchPath = impGlobals.DialogPath

            ' The folder is created if it is missing, so later saves and directory listings have a
            ' folder to use.
            Dim dirCheck As New DirectoryInfo(impGlobals.DialogPath)
            If Not dirCheck.Exists Then
                dirCheck.Create()
            End If
            dirCheck = Nothing

            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Startup - World")
            ' Assigning the WithEvents fields attaches their Handles methods. Login and world
            ' events reach this class only from here on.
            ACWorld = Core.WorldFilter
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Startup - Char")
            ACCharacter = Core.CharacterFilter
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Startup - Hooks")
            ACHooks = Host.Actions

            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Startup - FileServices")
            ' The file service is optional. When the filter is absent, the lookup tables stay
            ' unset and DataAvailable is not set to True.
            Dim fileServ As FileService = Core.Filter(Of FileService)()
            If Not fileServ Is Nothing Then
                impDescriptions.DataAvailable = True
                impDescriptions.tableSpells = fileServ.SpellTable
                impDescriptions.tableSkills = fileServ.SkillTable
                impDescriptions.tableMaterials = fileServ.MaterialTable
                impDescriptions.tableSpecies = fileServ.SpeciesTable
                impDescriptions.tableComponents = fileServ.ComponentTable
            End If
            ' The imbue and chat help data load whether or not the file service was found.
            impDescriptions.tableImbues.Load()
            impDescriptions.chatHelp.Load()

            ' The Init routines copy setting values into controls, so they must run after the
            ' load. SetupSearchList must follow InitOptionChoices, which puts only a single fixed
            ' entry into cmbSearchXML.
            InitScanControls()

            InitOptionCheckBoxes()
            InitOptionChoices()
            InitOptionEditboxes()

            SetupSearchList()

            ' ItemDisplay writes item details into this list, so it must be set before any
            ' item is selected. The item document starts with its empty Items root, which a
            ' search adds to when Clear On Search is off.
            ItemDisplay.listDisplay = TryCast(DefaultView.Controls("listDisplay"), ListWrapper)
            ItemDisplay.ClearXML()

            ' Pack scan is the default mode. onScanType keeps one of the three mode boxes checked
            ' when a box is clicked.
            chkPackScan.Checked = True

            ' A negative saved coordinate leaves the view where it opens. Otherwise only its left
            ' and top move, and its width and height are kept.
            If impGlobals.impSettings.SaveViewPosition AndAlso impGlobals.impSettings.MainViewTop > -1 AndAlso impGlobals.impSettings.MainViewLeft > -1 Then
                Dim viewRect As New System.Drawing.Rectangle(impGlobals.impSettings.MainViewLeft, impGlobals.impSettings.MainViewTop, DefaultView.Position.Width, DefaultView.Position.Height)
                DefaultView.Position = viewRect
            End If

        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Startup - " & ex.Message & ex.StackTrace)
        End Try
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Startup - Complete")
    End Sub

    ''' <summary>
    ''' The view position is copied into settings before they are saved, so it must stay ahead of
    ''' Save. Setting the WithEvents fields to Nothing afterwards also detaches their handlers.
    ''' </summary>
    Protected Overrides Sub Shutdown()
        Try
            If impGlobals.impSettings.SaveViewPosition Then
                impGlobals.impSettings.MainViewTop = DefaultView.Position.Top
                impGlobals.impSettings.MainViewLeft = DefaultView.Position.Left
            End If

            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Saving Settings - " & impGlobals.myPath & "ImpSettings.XML")
            impGlobals.impSettings.Save(impGlobals.myPath & "ImpSettings.XML")
            impGlobals.impSettings = Nothing

            impGlobals.self = Nothing
            impGlobals.myHost = Nothing

            If impDescriptions.DataAvailable Then
                impDescriptions.DataAvailable = False
                impDescriptions.tableSpells = Nothing
                impDescriptions.tableSkills = Nothing
                impDescriptions.tableMaterials = Nothing
                impDescriptions.tableSpecies = Nothing
            End If

            ACWorld = Nothing
            ACCharacter = Nothing
            ACHooks = Nothing

        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Shutdown - " & ex.Message & ex.StackTrace)
        End Try
        Trace.WriteLine("Shutdown - Complete")
    End Sub

#Region "Init"
    ''' <summary>
    ''' Buttons are found by name, cmdPack0 to cmdPack8 and cmdType0 to cmdType9, matching the array
    ''' indices, and every toggle starts enabled. TryCast leaves Ctrl as Nothing if a control is not
    ''' a button.
    ''' </summary>
    Private Sub InitScanControls()
        Try
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Init Scan Controls")
            'Packs
            Dim i As Integer
            For i = 0 To tglPacks.Length - 1
                tglPacks(i).Scan = True
                tglPacks(i).Ctrl = TryCast(DefaultView.Controls("cmdPack" & i.ToString), ButtonWrapper)
            Next

            For i = 0 To tglTypes.Length - 1
                tglTypes(i).Scan = True
                tglTypes(i).Ctrl = TryCast(DefaultView.Controls("cmdType" & i.ToString), ButtonWrapper)
            Next

            'ItemType FilterMask Values
            tglTypes(0).Mask = &H2 'Armor
            tglTypes(1).Mask = &H4 'Clothing
            tglTypes(2).Mask = &H1 'Misc Equippable
            tglTypes(3).Mask = &H100&  'Jewlery
            tglTypes(4).Mask = &H8000&  'Weapon
            tglTypes(5).Mask = &H8&  'Food
            tglTypes(6).Mask = &H800&  'Casters
            tglTypes(7).Mask = &H4EC00000  'Magic Items
            tglTypes(8).Mask = &H4000&  'Salvage
            tglTypes(9).Mask = &HB13F36F0  'Trade Notes
            ' Trade Notes starts excluded, so a default type scan ORs the other nine masks.
            tglTypes(9).Scan = False
        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Scan Controls - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Copies each persisted option into its checkbox. onOptions writes changes back, so both
    ''' routines must pair each box with the same setting.
    ''' </summary>
    Private Sub InitOptionCheckBoxes()
        Try
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Init Checkboxes")
            'ID Options
            CType(DefaultView.Controls("chkChatOutput"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.ChatOutput

            CType(DefaultView.Controls("chkSmartID"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.IDSmartScan
            CType(DefaultView.Controls("chkItemIDActual"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.IDActualData
            CType(DefaultView.Controls("chkItemIDChat"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.IDToChat
            CType(DefaultView.Controls("chkItemIDClipboard"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.IDToClipboard

            'Search Options
            CType(DefaultView.Controls("chkSaveViewPosition"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SaveViewPosition
            CType(DefaultView.Controls("chkSearchName"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SearchName
            CType(DefaultView.Controls("chkSearchDesc"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SearchDescription
            CType(DefaultView.Controls("chkSearchSpells"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SearchSpells

            CType(DefaultView.Controls("chkFilterServer"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SearchFilterServer
            CType(DefaultView.Controls("chkFilterIDType"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SearchFilterFullID
            CType(DefaultView.Controls("chkClearOnSearch"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SearchClearList
            CType(DefaultView.Controls("chkIncludeChest"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SearchIncludeChests

            'XML Options
            CType(DefaultView.Controls("chkAutoSave"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SaveOnID
            CType(DefaultView.Controls("chkPrefixServer"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SavePrefixServer
            CType(DefaultView.Controls("chkSuffixType"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SaveSuffixType

            CType(DefaultView.Controls("chkSaveXML"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SaveXMLFormat
            CType(DefaultView.Controls("chkSaveHTML"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SaveHTMLFormat
            CType(DefaultView.Controls("chkSaveText"), Decal.Adapter.Wrappers.CheckBoxWrapper).Checked = impGlobals.impSettings.SaveTextFormat

        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Option Checkboxes - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    Private Sub InitOptionChoices()
        Dim styleName As String, i As Integer

        Try
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Init Choice Controls")

            ' The item data is the chat window number, one more than the list index: Main is 1,
            ' and Chat 1 to Chat 4 are 2 to 5. A saved ChatWindow of 3 selects index 2, shown as
            ' Chat 2.
            cmbChatWindow.Clear()
            cmbChatWindow.Add("Main", 1)
            Dim index As Byte
            For index = 1 To 4
                cmbChatWindow.Add("Chat " & index, index + 1)
            Next
            cmbChatWindow.Selected = impGlobals.impSettings.ChatWindow - 1

            ' Both lists start with one fixed entry. In Startup, SetupSearchList later replaces
            ' the contents of cmbSearchXML with the files it finds.
            cmbSearchXML.Clear()
            cmbSearchXML.Add("FUNKY MONKEY", 1)

            cmbPostXML.Clear()
            cmbPostXML.Add("MONKEY FUNKY", 1)

            Dim StyleInfo As FileInfo
            'HTML Stylesheet
            i = 0
            styleName = ""
            Dim dirInfo As New DirectoryInfo(impGlobals.myPath & "Stylesheets\")

            cmbHtmlXSLT.Clear()
            cmbHtmlXSLT.Add("{Default}", "Html.Default.xslt")
            For Each StyleInfo In dirInfo.GetFiles("*.Html.xslt")
                ' Drops the 10-character ".Html.xslt" suffix for display, so "Blue.Html.xslt"
                ' is listed as "Blue". The full file name is the item data.
                styleName = StyleInfo.Name.Substring(0, StyleInfo.Name.Length - 10)
                cmbHtmlXSLT.Add(styleName, StyleInfo.Name)
                If StyleInfo.Name = impGlobals.impSettings.SaveXSLTHtml Then
                    i = cmbHtmlXSLT.Count - 1
                End If
            Next
            cmbHtmlXSLT.Selected = i
            ' An empty setting is filled with the default file name, so SaveXMLFile has a name to
            ' look up under Stylesheets.
            If impGlobals.impSettings.SaveXSLTHtml.Length = 0 Then impGlobals.impSettings.SaveXSLTHtml = "Html.Default.xslt"

            'Text Stylesheet
            i = 0
            cmbTextXSLT.Clear()
            cmbTextXSLT.Add("{Default}", "Text.Default.xslt")
            For Each StyleInfo In dirInfo.GetFiles("*.Text.xslt")
                ' Same 10-character trim, here for ".Text.xslt".
                styleName = StyleInfo.Name.Substring(0, StyleInfo.Name.Length - 10)
                cmbTextXSLT.Add(styleName, StyleInfo.Name)
                If StyleInfo.Name = impGlobals.impSettings.SaveXSLTText Then
                    i = cmbTextXSLT.Count - 1
                End If
            Next
            cmbTextXSLT.Selected = i
            If impGlobals.impSettings.SaveXSLTText.Length = 0 Then impGlobals.impSettings.SaveXSLTText = "Text.Default.xslt"

        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Option Choices - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    Private Sub InitOptionEditboxes()
        Try
            ' Shows the save directory as loaded or defaulted by Startup.
            txtSaveDir.Text = impGlobals.impSettings.SaveDirectory
        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Option Choices - " & ex.Message & ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "List"
    Private Sub onListItems(ByVal sender As Object, ByVal e As ListSelectEventArgs) Handles listItems.Selected
        Try
            ' Column 1 holds the item id written by DisplayXML, onLoadXML or AddToItemList.
            ' ItemDisplay fills listDisplay with that item's details.
            Dim itemID As Integer = CInt(listItems(e.Row)(1)(0))
            ItemDisplay.DisplayItem(itemID)
        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "onListItems - " & ex.Message & ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "Options"
#Region "Scan Controls"
    ''' <summary>
    ''' Makes the three mode boxes act as one choice. All three are cleared, then the box that
    ''' raised the event is checked again, so clicking a checked box leaves it checked.
    ''' </summary>
    Private Sub onScanType(ByVal sender As Object, ByVal e As CheckBoxChangeEventArgs) _
    Handles chkPackScan.Change, chkChestScan.Change, chkTypeScan.Change
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "chkScanType_Change - " & e.Id)
        chkPackScan.Checked = False
        chkChestScan.Checked = False
        chkTypeScan.Checked = False

        Select Case e.Id
            Case chkPackScan.Id
                chkPackScan.Checked = True
            Case chkChestScan.Id
                chkChestScan.Checked = True
            Case chkTypeScan.Id
                chkTypeScan.Checked = True
        End Select
    End Sub
#End Region

#Region "Choice List"
    Private Sub onInvXSLT(ByVal sender As Object, ByVal e As IndexChangeEventArgs) Handles cmbHtmlXSLT.Change
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "onInvXSLT")
        If e.Index > -1 Then
            ' Stores the item data, which is the full stylesheet file name such as Blue.Html.xslt,
            ' not the trimmed text shown.
            impGlobals.impSettings.SaveXSLTHtml = Convert.ToString(Me.cmbHtmlXSLT.Data.Item(e.Index))
        End If
    End Sub

    Private Sub onTradeXSLT(ByVal sender As Object, ByVal e As IndexChangeEventArgs) Handles cmbTextXSLT.Change
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "cmbTextXSLT")
        If e.Index > -1 Then
            impGlobals.impSettings.SaveXSLTText = Convert.ToString(Me.cmbTextXSLT.Data.Item(e.Index))
        End If
    End Sub

    Private Sub onChatWindow(ByVal sender As Object, ByVal e As Decal.Adapter.IndexChangeEventArgs) Handles cmbChatWindow.Change
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "onChatWindow")
        If e.Index > -1 Then
            ' Converts the list position back to a window number through the item data, so
            ' selecting Chat 4 stores 5.
            impGlobals.impSettings.ChatWindow = Convert.ToByte(Me.cmbChatWindow.Data.Item(e.Index))
        End If
    End Sub
#End Region

#Region "Check Box"
    Private Sub onMarkTrade(ByVal sender As Object, ByVal e As Decal.Adapter.CheckBoxChangeEventArgs) Handles chkItemTrade.Change
        If impGlobals.impSettings.ChatOutput Then AddChat("Comming Soon", 14)
    End Sub

    Private Sub onSaveDirEnd(ByVal sender As Object, ByVal e As TextBoxEndEventArgs) Handles txtSaveDir.End
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "txtSaveDir Edit")
        ' Only an existing folder is accepted. An empty or missing path puts the stored directory
        ' back into the box. Typing C:\Saves stores C:\Saves\.
        If (txtSaveDir.Text.Length > 0) Then
            Dim dirInfo As New DirectoryInfo(txtSaveDir.Text)
            If dirInfo.Exists Then
                Trace.WriteLine("Update Setting")
                ' Callers prepend the path to file names without adding a separator, so it
                ' is stored with a trailing one.
                impGlobals.impSettings.SaveDirectory = dirInfo.ToString
                If Not dirInfo.ToString.EndsWith(IO.Path.DirectorySeparatorChar) Then impGlobals.impSettings.SaveDirectory &= IO.Path.DirectorySeparatorChar
            Else
                txtSaveDir.Text = impGlobals.impSettings.SaveDirectory
            End If
            dirInfo = Nothing
        Else
            txtSaveDir.Text = impGlobals.impSettings.SaveDirectory
        End If
    End Sub

    Private Sub onPostXMLChange(ByVal sender As Object, ByVal e As Decal.Adapter.IndexChangeEventArgs) Handles cmbPostXML.Change
        If impGlobals.impSettings.ChatOutput Then AddChat("Comming Soon", 14)
    End Sub

    'Search
    Private Sub onSearchEnd(ByVal sender As Object, ByVal e As Decal.Adapter.TextBoxEndEventArgs) Handles txtSearch.End
        SearchXMLs()
    End Sub
#End Region

#Region "Toggle Controls"
#Region "Scan"
    <ControlEvent("cmdStartScan", "Click")> _
    Private Sub onStart(ByVal sender As Object, ByVal e As ControlEventArgs)
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "onStart - Click")
        ' A type scan takes priority over a chest scan. A pack scan is started when neither of
        ' those boxes is checked.
        If chkTypeScan.Checked Then
            BeginScan(eScanType.eType)
        ElseIf chkChestScan.Checked Then
            BeginScan(eScanType.eChest)
        Else
            BeginScan(eScanType.ePack)
        End If
    End Sub

    <ControlEvent("cmdCancelScan", "Click")> _
    Private Sub onCancel(ByVal sender As Object, ByVal e As ControlEventArgs)
        ' Stops a running scan; see CancelActions.
        CancelActions()
    End Sub

    <ControlEvent("cmdPack0", "Click"), _
     ControlEvent("cmdPack1", "Click"), _
     ControlEvent("cmdPack2", "Click"), _
     ControlEvent("cmdPack3", "Click"), _
     ControlEvent("cmdPack4", "Click"), _
     ControlEvent("cmdPack5", "Click"), _
     ControlEvent("cmdPack6", "Click"), _
     ControlEvent("cmdPack7", "Click"), _
     ControlEvent("cmdPack8", "Click")> _
    Private Sub onPack(ByVal sender As Object, ByVal e As ControlEventArgs)
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "tglPack_Accepted - " & e.Id)
        ' Control ids 2 to 10 map to slots 0 to 8, and any other id is ignored. Only real packs
        ' toggle. An excluded slot shows IconCancel, and CheckFullScan then turns the next pack
        ' scan into a partial one.
        Dim tglIndex As Integer = e.Id - 2
        If tglIndex >= 0 AndAlso tglIndex <= 8 Then
            With tglPacks(tglIndex)
                If .isPack Then
                    .Scan = Not .Scan
                    If .Scan Then
                        .Ctrl.SetImages(0, 0, 0)
                    Else
                        .Ctrl.SetImages(0, impGlobals.IconCancel, impGlobals.IconCancel)
                    End If
                End If
            End With
        End If
    End Sub

    <ControlEvent("cmdType0", "Click"), _
     ControlEvent("cmdType1", "Click"), _
     ControlEvent("cmdType2", "Click"), _
     ControlEvent("cmdType3", "Click"), _
     ControlEvent("cmdType4", "Click"), _
     ControlEvent("cmdType5", "Click"), _
     ControlEvent("cmdType6", "Click"), _
     ControlEvent("cmdType7", "Click"), _
     ControlEvent("cmdType8", "Click"), _
     ControlEvent("cmdType9", "Click")> _
    Private Sub onType(ByVal sender As Object, ByVal e As ControlEventArgs)
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "tglType_Accepted - " & e.Id)
        ' Control ids 15 to 24 map to type slots 0 to 9. A toggle only changes which masks
        ' BuildIDMask ORs into the next type scan.
        Dim tglIndex As Integer = e.Id - 15
        If tglIndex >= 0 AndAlso tglIndex <= 9 Then
            With tglTypes(tglIndex)
                .Scan = Not .Scan
                If .Scan Then
                    .Ctrl.SetImages(0, 0, 0)
                Else
                    .Ctrl.SetImages(0, impGlobals.IconCancel, impGlobals.IconCancel)
                End If
            End With
        End If
    End Sub
#End Region

#Region "View"
    <ControlEvent("cmdLoadXML", "Click")> _
    Private Sub onLoadXML(sender As Object, e As Decal.Adapter.ControlEventArgs)
        ' Replaces the current document with the selected file from the search folder, then lists
        ' each child of its Items element from its GUID, Icon, ItemName and ItemCategory
        ' attributes. A file that does not exist leaves the list untouched. A missing attribute
        ' throws, and the rows added so far stay.
        Try
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Load XML")
            If Not cmbSearchXML.Selected = -1 Then

                Dim xmlFile As String = impGlobals.SearchPath & Convert.ToString(cmbSearchXML.Data.Item(cmbSearchXML.Selected))
                Dim xmlInfo As New FileInfo(xmlFile)

                If xmlInfo.Exists Then
                    ClearDisplay(True)
                    ' With the resolver cleared, the load does not fetch external resources that
                    ' the file refers to.
                    ItemDisplay.xmlItems.XmlResolver = Nothing
                    ItemDisplay.xmlItems.Load(xmlFile)
                    Dim rowX As ListRow
                    Dim xmlNodes As XmlNode
                    Dim iIcon As Integer
                    Dim xmlList As XmlNode = ItemDisplay.xmlItems.SelectSingleNode("//Items")
                    For Each xmlNodes In xmlList
                        rowX = listItems.Add
                        rowX(0)(0) = 0
                        rowX(1)(0) = CInt(xmlNodes.Attributes.GetNamedItem("GUID").Value)
                        iIcon = CInt(xmlNodes.Attributes.GetNamedItem("Icon").Value)
                        ' An icon of 0 leaves the icon cell empty. Any other icon gets the same
                        ' offset added as in DisplayXML and AddToItemList.
                        If Not iIcon = 0 Then
                            iIcon += &H6000000
                            rowX(2)(1) = iIcon
                        End If
                        rowX(3)(0) = xmlNodes.Attributes.GetNamedItem("ItemName").Value
                        rowX(4)(0) = xmlNodes.Attributes.GetNamedItem("ItemCategory").Value
                    Next
                End If
            End If
        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "onLoadXML - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    <ControlEvent("cmdLoadPath", "Click")> _
    Private Sub onLoadPath(sender As Object, e As Decal.Adapter.ControlEventArgs)
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "cmdLoadPath Click")
        ' The dialog opens at the current search folder. In UpdateFilePath, case 33 takes a new
        ' search folder and case 59 a new save folder.
        impGlobals.DialogPath = impGlobals.SearchPath
        FileOpenDialog.Open(e.Id, FileOpenView.DialogType.Directory)
    End Sub

    <ControlEvent("cmdClearViewer", "Click")> _
    Private Sub onClearViewer(sender As Object, e As Decal.Adapter.ControlEventArgs)
        ' Clears the list, the detail pane and the item document.
        ClearDisplay(True)
    End Sub

    <ControlEvent("cmdSearch", "Click")> _
    Private Sub onSearch(sender As Object, e As Decal.Adapter.ControlEventArgs)
        ' Runs the same search as ending an edit in txtSearch.
        SearchXMLs()
    End Sub


    <ControlEvent("cmdSaveXML", "Click")> _
    Private Sub onSaveXML(sender As Object, e As Decal.Adapter.ControlEventArgs)
        ' A blank name is ignored. SaveXMLBrowse decides whether the text is a full path.
        If txtSaveXML.Text.Trim <> "" Then
            SaveXMLBrowse(txtSaveXML.Text)
        End If
    End Sub

    <ControlEvent("cmdSaveBrowse", "Click")> _
    Private Sub onSaveBrowse(sender As Object, e As Decal.Adapter.ControlEventArgs)
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "cmdSaveBrowse Click")
        ' The dialog opens at the save folder in save-file mode.
        impGlobals.DialogPath = impGlobals.impSettings.SaveDirectory
        FileOpenDialog.Open(e.Id, FileOpenView.DialogType.SaveFile)
    End Sub

    <ControlEvent("cmdPostXML", "Click")> _
    Private Sub onPostXML(sender As Object, e As Decal.Adapter.ControlEventArgs)
        If impGlobals.impSettings.ChatOutput Then AddChat("Comming Soon", 14)
    End Sub

    <ControlEvent("cmdPostURL", "Click")> _
    Private Sub onPostURL(sender As Object, e As Decal.Adapter.ControlEventArgs)
        If impGlobals.impSettings.ChatOutput Then AddChat("Comming Soon", 14)
    End Sub

    <ControlEvent("cmdSaveDir", "Click")> _
    Private Sub onSaveDir(sender As Object, e As Decal.Adapter.ControlEventArgs)
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "cmdSaveDir Click")
        impGlobals.DialogPath = impGlobals.impSettings.SaveDirectory
        FileOpenDialog.Open(e.Id, FileOpenView.DialogType.Directory)
    End Sub
#End Region

#Region "Sort"
    <ControlEvent("cmdSortName", "Click"), _
     ControlEvent("cmdSortSlot", "Click"), _
     ControlEvent("cmdSortCat", "Click")> _
    Private Sub onSortItems(sender As Object, e As Decal.Adapter.ControlEventArgs)
        Try
            ' Builds a stylesheet from the shared prefix and suffix around one or two xsl:sort
            ' keys. It runs that over the item document into memory and loads the result back, so
            ' the new order stays in the document for later saves and displays.
            ' ClearDisplay(False) empties the rows but keeps the document that the sort reads.
            ClearDisplay(False)

            Dim xslt As New XslCompiledTransform()

            Select Case e.Id
                Case 67
                    xslt.Load(New XmlTextReader(New StringReader(String.Concat( _
                    impGlobals.impSortPrefix, _
                    "<xsl:sort select=""@ItemName"" />", _
                    impGlobals.impSortSuffix))))
                Case 68
                    ' The numeric sort orders by container, then by slot, so slot 10 follows slot
                    ' 9 rather than slot 1.
                    xslt.Load(New XmlTextReader(New StringReader(String.Concat( _
                    impGlobals.impSortPrefix, _
                    "<xsl:sort select=""@Container"" data-type=""number"" />", _
                    "<xsl:sort select=""@ContainerSlot"" data-type=""number"" />", _
                    impGlobals.impSortSuffix))))
                Case 70
                    ' Sorts by category, then by name within each category.
                    xslt.Load(New XmlTextReader(New StringReader(String.Concat( _
                    impGlobals.impSortPrefix, _
                    "<xsl:sort select=""@ItemCategory"" />", _
                    "<xsl:sort select=""@ItemName"" />", _
                    impGlobals.impSortSuffix))))
            End Select
            Dim ms As New MemoryStream()

            xslt.Transform(ItemDisplay.xmlItems, Nothing, ms)
            ' The stream is rewound to 0 so Load reads the transform output from its start.
            ms.Position = 0
            ItemDisplay.xmlItems.Load(ms)

            DisplayXML()

        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "onSortItems - " & ex.Message & ex.StackTrace)
        End Try
    End Sub
#End Region
#End Region

#Region "Regular Controls"
    <ControlEvent("cmdMarkAll", "Click")> _
    Private Sub onMarkAll(sender As Object, e As Decal.Adapter.ControlEventArgs)
        If impGlobals.impSettings.ChatOutput Then AddChat("Comming Soon", 14)
    End Sub

    <ControlEvent("chkSmartID", "Change"), _
     ControlEvent("chkItemIDActual", "Change"), _
     ControlEvent("chkItemIDChat", "Change"), _
     ControlEvent("chkItemIDClipboard", "Change"), _
     ControlEvent("chkChatOutput", "Change"), _
     ControlEvent("chkSaveViewPosition", "Change"), _
     ControlEvent("chkSearchName", "Change"), _
     ControlEvent("chkSearchDesc", "Change"), _
     ControlEvent("chkSearchSpells", "Change"), _
     ControlEvent("chkFilterServer", "Change"), _
     ControlEvent("chkFilterIDType", "Change"), _
     ControlEvent("chkClearOnSearch", "Change"), _
     ControlEvent("chkIncludeChest", "Change"), _
     ControlEvent("chkAutoSave", "Change"), _
     ControlEvent("chkPrefixServer", "Change"), _
     ControlEvent("chkSuffixType", "Change"), _
     ControlEvent("chkSaveXML", "Change"), _
     ControlEvent("chkSaveHTML", "Change"), _
     ControlEvent("chkSaveText", "Change")> _
        Private Sub onOptions(sender As Object, e As Decal.Adapter.CheckBoxChangeEventArgs)

        ' Each checkbox id selects one setting. The cases that change SearchFilterServer,
        ' SearchFilterFullID or SearchIncludeChests change which files SearchFilterList shows, so
        ' they rebuild it at once. SearchClearList only affects the next search.
        Select Case e.Id
            'ID
            Case 26 : impGlobals.impSettings.IDSmartScan = e.Checked
            Case 27 : impGlobals.impSettings.IDActualData = e.Checked
            Case 28 : impGlobals.impSettings.IDToChat = e.Checked
            Case 29 : impGlobals.impSettings.IDToClipboard = e.Checked

            'Chat
            Case 30 : impGlobals.impSettings.ChatOutput = e.Checked

            'Search
            Case 40 : impGlobals.impSettings.SearchName = e.Checked
            Case 41 : impGlobals.impSettings.SearchDescription = e.Checked
            Case 42 : impGlobals.impSettings.SearchSpells = e.Checked

            Case 43 : impGlobals.impSettings.SearchFilterServer = e.Checked : SetupSearchList()
            Case 44 : impGlobals.impSettings.SearchFilterFullID = e.Checked : SetupSearchList()
            Case 46 : impGlobals.impSettings.SearchIncludeChests = e.Checked : SetupSearchList()

            Case 45 : impGlobals.impSettings.SearchClearList = e.Checked

            'Save
            Case 55 : impGlobals.impSettings.SaveOnID = e.Checked
            Case 56 : impGlobals.impSettings.SavePrefixServer = e.Checked
            Case 57 : impGlobals.impSettings.SaveSuffixType = e.Checked

            'View
            Case 58 : impGlobals.impSettings.SaveViewPosition = e.Checked

            Case 62 : impGlobals.impSettings.SaveXMLFormat = e.Checked
            Case 63 : impGlobals.impSettings.SaveHTMLFormat = e.Checked
            Case 64 : impGlobals.impSettings.SaveTextFormat = e.Checked
        End Select
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "onOptions " & e.Id & " - " & e.Checked.ToString)
    End Sub
#End Region
#End Region

#Region "Sub Routines"
    'Setup the Selected Default File Path's
    Friend Sub UpdateFilePath(ByVal controlID As Integer, ByVal newPath As String)
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Verbose, "Update File Path [" & controlID & "] - " & newPath)

        ' Case 33 changes only this session's search folder and reloads the file list. Case 59
        ' changes the saved setting and its text box. Any other id changes nothing.
        Select Case controlID
            Case 33
                Dim dirInfo As New DirectoryInfo(newPath)
                ' A missing folder is reported and nothing changes. A folder gets a trailing
                ' separator, as file names are appended to it.
                If dirInfo.Exists Then
                    If Not newPath.EndsWith(IO.Path.DirectorySeparatorChar) Then newPath &= IO.Path.DirectorySeparatorChar
                    If impGlobals.impSettings.ChatOutput Then AddChat("Directory Changed To - [" & newPath & "]", 11)
                    impGlobals.SearchPath = newPath
                    SetupSearchList()
                Else
                    If impGlobals.impSettings.ChatOutput Then AddChat("Invalid Directory - [" & newPath & "]", 6)
                End If
            Case 59
                Dim dirInfo As New DirectoryInfo(newPath)
                If dirInfo.Exists Then
                    If Not newPath.EndsWith(IO.Path.DirectorySeparatorChar) Then newPath &= IO.Path.DirectorySeparatorChar
                    If impGlobals.impSettings.ChatOutput Then AddChat("Directory Changed To - [" & newPath & "]", 11)
                    txtSaveDir.Text = newPath
                    impGlobals.impSettings.SaveDirectory = newPath
                Else
                    If impGlobals.impSettings.ChatOutput Then AddChat("Invalid Directory - [" & newPath & "]", 6)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds all nine slots from the current inventory, so earlier toggles are lost. Every slot
    ''' is reset to unscanned and blank, then the main backpack and each side pack found are set to
    ''' scan.
    ''' </summary>
    Private Sub UpdatePacks()
        Try
            If LoginComplete Then
                Dim iNum As Integer
                Dim iFlag As Integer = 0

                Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Pack Scan - Start")
                'Reset Pack Containers
                For iNum = 0 To tglPacks.Length - 1
                    With tglPacks(iNum)
                        .PackID = 0
                        .Scan = False
                        .isPack = False
                        .Icon = 0
                        .Ctrl.SetImages(0, 0, 0)
                        .Ctrl.Matte = Drawing.Color.Teal
                        .Ctrl.Background = 0
                    End With
                Next
                'Setup your Backpack Container
                tglPacks(0).PackID = ACCharacter.Id
                tglPacks(0).Scan = True
                tglPacks(0).Ctrl.Matte = Drawing.Color.Black
                tglPacks(0).Ctrl.Background = &H600127E
                tglPacks(0).isPack = True

                'Begin looking for Containers
                Dim invContents As WorldObjectCollection = ACWorld.GetInventory
                ' Only inventory objects that pass category filter 640 are considered. Among them,
                ' a Behavior value with any bit of &H800001 set gives a nonzero AND, which counts
                ' as True, and marks the object for placement.
                invContents.SetFilter(New ByCategoryFilter(640))
                iNum = 1
                iFlag = 0
                For Each woCon As WorldObject In invContents
                    iFlag = woCon.Values(LongValueKey.Behavior)
                    If (iFlag And &H800001) Then
                        ' SlotLegacy 0 goes to slot 1 and SlotLegacy 7 to slot 8. Other values are
                        ' skipped, which also keeps the index inside the nine-entry array.
                        iNum = woCon.Values(LongValueKey.SlotLegacy) + 1
                        If iNum > 0 And iNum < 9 Then
                            With tglPacks(iNum)
                                ' A non-container still fills its slot and icon but gets isPack
                                ' False. onPack will not toggle it, and partial scans and
                                ' CheckFullScan skip it.
                                .isPack = (woCon.ObjectClass = ObjectClass.Container)
                                .PackID = woCon.Id
                                .Scan = True

                                .Icon = woCon.Values(LongValueKey.Icon) + &H6000000
                                .Ctrl.Matte = Drawing.Color.Black
                                .Ctrl.Background = .Icon
                            End With
                        End If
                    End If
                Next
                Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Pack Scan - End")
            End If
        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Update Pack - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' ORs the masks of the enabled type toggles. A result of 0 means none is enabled, which
    ''' BeginScan reports as nothing selected. With only Armor and Clothing on, the mask is &amp;H2
    ''' Or &amp;H4 = &amp;H6.
    ''' </summary>
    Private Function BuildIDMask() As Integer
        Dim ItemMask As Integer = 0
        For Each scanItem As StructTypeScan In tglTypes
            If scanItem.Scan Then ItemMask = ItemMask Or scanItem.Mask
        Next
        Return ItemMask
    End Function

    ''' <summary>
    ''' Does nothing while a scan is running. Each mode sets curType, which SetupItemDisplay,
    ''' BuildPackScanQueue and the saved file name all read. It then queues ids that lack ident data
    ''' and lists items that already have it at once. QueueCreated separates "nothing needed an ID"
    ''' from "nothing was selected".
    ''' </summary>
    Private Sub BeginScan(scanType As eScanType)
        Try
            If Not ProccessingID Then

                Dim QueueCreated As Boolean = False
                'Init Scan
                IDQueue.Clear()
                ClearDisplay(True)
                Select Case scanType
                    'Type Scan
                    Case eScanType.eType
                        impGlobals.curType = "TYPE"
                        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "onStart - Type")
                        SetupItemDisplay(impGlobals.curType)

                        'Setup the Query
                        Dim invContents As WorldObjectCollection = ACWorld.GetInventory
                        Dim iMask As Integer = BuildIDMask()
                        ' A zero mask skips the query, so QueueCreated stays False and the scan
                        ' ends as nothing selected.
                        If iMask <> 0 Then
                            QueueCreated = True
                            invContents.SetFilter(New ByCategoryFilter(iMask))

                            'Add items to the Queue
                            For Each tWO As WorldObject In invContents
                                If tWO.HasIdData Then
                                    AddToItemList(tWO)
                                Else
                                    IDQueue.EnQueue(tWO.Id)
                                End If
                            Next
                        End If
                    'Chest Scan
                    Case eScanType.eChest
                        impGlobals.curType = "CHEST"

                        ' OpenedContainer is tested as a Boolean, so an id of 0 skips the chest
                        ' scan and leaves QueueCreated False.
                        If ACHooks.OpenedContainer Then
                            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "onStart - Chest")
                            SetupItemDisplay(impGlobals.curType)
                            ChestID = ACHooks.OpenedContainer
                            QueueCreated = BuildContainerScanQueue(ChestID)
                        End If
                    'Pack Scan
                    Case eScanType.ePack
                        'Determine if we're doing a Partial or Full Scan
                        If CheckFullScan() Then
                            impGlobals.curType = "FULL"
                        Else
                            impGlobals.curType = "PACK"
                        End If
                        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "onStart - Pack")
                        SetupItemDisplay(impGlobals.curType)
                        QueueCreated = BuildPackScanQueue()
                    'Full Scan
                    Case eScanType.eFull
                        impGlobals.curType = "FULL"
                        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "onStart - Full")
                        SetupItemDisplay(impGlobals.curType)
                        QueueCreated = BuildPackScanQueue()
                End Select

                'Finish Setting Up the List
                If IDQueue.Count = 0 Then
                    If QueueCreated Then
                        If impGlobals.impSettings.ChatOutput Then AddChat("No Items Require Identification - Skipping.", 5)
                        If impGlobals.impSettings.SaveOnID Then SaveScanXML()
                    Else
                        If impGlobals.impSettings.ChatOutput Then AddChat("No Items Selected For Identification.", 5)
                    End If
                    lblListCnt.Text = listItems.RowCount.ToString & " Items"
                Else
                    ' With 12 ids queued and 30 rows already listed, the label starts at "30 of
                    ' 42" and the meter at 0 of 12.
                    IDCount = IDQueue.Count + listItems.RowCount
                    lblListCnt.Text = listItems.RowCount.ToString & " of " & IDCount
                    Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "onStart - Begin Scan")
                    'Set the Start Time and Begin Scanning Items
                    ProccessingStart = DateTime.Now
                    prgActionMeter.PostText = " of " & IDQueue.Count.ToString
                    prgActionMeter.MaxValue = IDQueue.Count
                    prgActionMeter.Value = 0
                    'Set First Item to Proccess
                    ACHooks.RequestId(IDQueue.Peek())
                    ProccessingID = True
                End If
            End If
        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "onStart - " & ex.Message & ex.StackTrace)
        End Try
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "onStart - Complete")
    End Sub

#Region "Search"
    ''' <summary>
    ''' Needs a non-blank term and at least one file besides the ALL entry. The term is upper-cased
    ''' before ItemDisplay.SearchXML sees it. For ALL, entries from index 1 on are searched,
    ''' skipping ALL itself at index 0.
    ''' </summary>
    Private Sub SearchXMLs()
        Dim iCnt As Integer
        Dim xmlFile As String
        Dim searchV As String
        Try
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "cmdSearch Click")

            searchV = txtSearch.Text.Trim
            If (searchV <> "") AndAlso (cmbSearchXML.Count > 1) AndAlso (cmbSearchXML.Selected <> -1) Then
                xmlFile = cmbSearchXML.Data(cmbSearchXML.Selected).ToString()

                'Clear the Display if Enabled
                If impGlobals.impSettings.SearchClearList Then
                    ClearDisplay(True)
                End If

                'Determine the files to be search, All or selected
                If xmlFile = "ALL" Then
                    For iCnt = 1 To (cmbSearchXML.Count - 1)
                        xmlFile = impGlobals.SearchPath & (cmbSearchXML.Data(iCnt)).ToString()
                        ItemDisplay.SearchXML(xmlFile, searchV.ToUpper())
                    Next
                Else
                    ItemDisplay.SearchXML(impGlobals.SearchPath & xmlFile, searchV.ToUpper())
                End If
                'Display the new Items List, in place of the rows shown before
                listItems.Clear()
                DisplayXML()
            End If

        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "onSearch - " & ex.Message & ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "Save"
    ''' <summary>
    ''' Builds the base name without an extension; SaveXMLFile adds .xml, .html or .txt. With prefix
    ''' and suffix on, server Alpha, player Hero and type FULL give Alpha-Hero-FULL, and a chest
    ''' with id &amp;H7A gives Alpha-0x7A-CHEST. These endings match the -full.xml and -chest.xml
    ''' filters in SetupSearchList.
    ''' </summary>
    Private Sub SaveScanXML()
        Dim saveF As String = ""

        If impGlobals.impSettings.SavePrefixServer Then saveF = impGlobals.curServer & "-"
        If impGlobals.curType = "CHEST" Then
            saveF &= "0x" & Hex(ChestID) & "-CHEST"
        Else
            saveF &= impGlobals.curPlayer
            If impGlobals.impSettings.SaveSuffixType Then
                saveF &= "-" & impGlobals.curType
            End If
        End If

        saveF = impGlobals.impSettings.SaveDirectory & saveF
        SaveXMLFile(saveF)
    End Sub

    Friend Sub SaveXMLBrowse(ByVal fileName As String)
        ' A name containing a colon or starting with two backslashes is used as given. Any other
        ' name goes under the save folder, and the box is updated to show the full path, so mine
        ' becomes the save folder plus mine.
        If Not (fileName.Contains(":") Or fileName.StartsWith("\\")) Then
            'If the File name doesn't meet the criteria to be a full path
            'Then the Drectory is added to that of the Saved Directory
            fileName = impGlobals.impSettings.SaveDirectory & fileName
            txtSaveXML.Text = fileName
        End If
        SaveXMLFile(fileName)
    End Sub

    ''' <summary>
    ''' Writes up to three files from one document and one base name, each format switched by its
    ''' own setting. A missing stylesheet is reported in chat whatever ChatOutput says, and the
    ''' other formats still run. One compiled transform is reloaded for each stylesheet.
    ''' </summary>
    Private Sub SaveXMLFile(ByVal fileName As String)
        ' Declared outside the Try, so the catch can close a stream that a failed transform left open.
        Dim fs As FileStream = Nothing
        Try
            'Items are saved corretly to have the Header Level stuff removed
            If impGlobals.impSettings.SaveXMLFormat Then
                ' The XML copy is written first, straight from the document, without a stylesheet.
                ItemDisplay.xmlItems.Save(fileName & ".xml")
            End If

            'Items are Post Viewed/and or Saved in Pre-Sorted Order
            'If HTML/Print or Text Output is desired on manual sort the XML
            If (impGlobals.impSettings.SaveHTMLFormat OrElse impGlobals.impSettings.SaveTextFormat) Then
                Dim xslt As New XslCompiledTransform()
                Dim xsltInfo As FileInfo
                Dim xsltFile As String = ""

                If impGlobals.impSettings.SaveHTMLFormat Then
                    xsltFile = impGlobals.myPath & "Stylesheets\" & impGlobals.impSettings.SaveXSLTHtml
                    xsltInfo = New FileInfo(xsltFile)
                    If xsltInfo.Exists Then
                        ' FileMode.Create replaces any existing file of that name.
                        fs = New FileStream(fileName & ".html", FileMode.Create)
                        xslt.Load(xsltInfo.FullName)
                        xslt.Transform(ItemDisplay.xmlItems, Nothing, fs)
                        fs.Position = 0
                        fs.Flush()
                        fs.Close()
                    Else
                        AddChat(xsltFile & " Template not found!", 8)
                    End If
                End If

                If impGlobals.impSettings.SaveTextFormat Then
                    xsltFile = impGlobals.myPath & "Stylesheets\" & impGlobals.impSettings.SaveXSLTText
                    xsltInfo = New FileInfo(xsltFile)
                    If xsltInfo.Exists Then
                        fs = New FileStream(fileName & ".txt", FileMode.Create)
                        xslt.Load(xsltInfo.FullName)
                        xslt.Transform(ItemDisplay.xmlItems, Nothing, fs)
                        fs.Position = 0
                        fs.Flush()
                        fs.Close()
                    Else
                        AddChat(xsltFile & " Template not found!", 8)
                    End If
                End If
                If Not fs Is Nothing Then fs.Dispose()

            End If

        Catch ex As Exception
            If Not fs Is Nothing Then fs.Dispose()
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Sort Items - " & ex.Message & ex.StackTrace)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Lists the XML files in the search folder whose content has an Items element, showing each
    ''' name trimmed of the server prefix and its ending. offset drops the server name and its dash.
    ''' fileEnd drops .xml (4), -full.xml (9) or -chest.xml (10). With the server and full-ID
    ''' filters on for server Alpha, Alpha-Hero-FULL.xml shows as Hero: length 19, minus 6, minus 9,
    ''' leaves 4 characters.
    ''' </summary>
    Private Sub SetupSearchList()
        Try
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Verbose, "Setup Search List")
            Dim searchF As String = ""
            Dim offset As Integer = 0
            Dim fileEnd As Integer = 4
            Dim isValid As Boolean = False

            ' The server name also starts the file pattern, Alpha*.xml for example, so with this
            ' filter on only files beginning with it are found.
            If impGlobals.impSettings.SearchFilterServer Then
                searchF &= ACCharacter.Server
                offset = ACCharacter.Server.Length + 1
            End If
            searchF &= "*.xml"

            cmbSearchXML.Clear()
            cmbSearchXML.Add("(Search All XMLS)", "ALL")
            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.XmlResolver = Nothing
            Dim newFileInfo As FileInfo
            Dim dirInfo As New DirectoryInfo(impGlobals.SearchPath)
            For Each newFileInfo In dirInfo.GetFiles(searchF)
                isValid = True
                fileEnd = 4
                ' With the full-ID filter on, only -full.xml files pass, plus -chest.xml files
                ' when chests are included. The ending test ignores case.
                If (impGlobals.impSettings.SearchFilterFullID) Then
                    isValid = False
                    If (newFileInfo.Name.ToLower.EndsWith("-full.xml")) Then
                        fileEnd = 9
                        isValid = True
                    ElseIf (impGlobals.impSettings.SearchIncludeChests AndAlso newFileInfo.Name.ToLower.EndsWith("-chest.xml")) Then
                        fileEnd = 10
                        isValid = True
                    End If
                End If

                If isValid Then
                    ' Each candidate is parsed in full. A file that fails to parse throws, and the
                    ' catch ends the listing at that point.
                    xmlDoc.Load(newFileInfo.FullName)
                    Dim xmlList As XmlNode = xmlDoc.SelectSingleNode("//Items")
                    If Not xmlList Is Nothing Then
                        cmbSearchXML.Add(newFileInfo.Name.Substring(offset, newFileInfo.Name.Length - offset - fileEnd), newFileInfo.Name)
                    End If
                End If
            Next
            ' Count is at least 1 because of the ALL entry, so index 0, ALL, is selected.
            If cmbSearchXML.Count > 0 Then cmbSearchXML.Selected = 0
        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Sort Items - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the item list, its count label and the detail pane. The item document is reset only
    ''' when clearData is True; the sort relies on keeping it.
    ''' </summary>
    Private Sub ClearDisplay(clearData As Boolean)
        listItems.Clear()
        lblListCnt.Text = ""
        ItemDisplay.listDisplay.Clear()
        If clearData Then
            ItemDisplay.ClearXML()
        End If
    End Sub

    ''' <summary>
    ''' Passes the monarch's id and name, or 0 and an empty name when Monarch is Nothing, together
    ''' with the scan type.
    ''' </summary>
    Private Sub SetupItemDisplay(dispType As String)
        If Not ACCharacter.Monarch Is Nothing Then
            ItemDisplay.SetupInventory(ACCharacter.Monarch.Id, ACCharacter.Monarch.Name, dispType)
        Else
            ItemDisplay.SetupInventory(0, String.Empty, dispType)
        End If
    End Sub

    ''' <summary>
    ''' Adds one row per child of the Items element, in document order, which is how a sort's new
    ''' order reaches the list. It does not clear the list itself; callers do that first.
    ''' </summary>
    Private Sub DisplayXML()
        Dim rowX As ListRow
        Dim xmlNodes As XmlNode, iIcon As Integer = 0
        Dim xmlList As XmlNode = ItemDisplay.xmlItems.SelectSingleNode("//Items")
        For Each xmlNodes In xmlList
            rowX = listItems.Add
            rowX(0)(0) = 0
            rowX(1)(0) = Convert.ToInt32(xmlNodes.Attributes.GetNamedItem("GUID").Value)
            iIcon = Convert.ToInt32(xmlNodes.Attributes.GetNamedItem("Icon").Value)
            If Not iIcon = 0 Then
                iIcon += &H6000000
                rowX(2)(1) = iIcon
            End If
            rowX(3)(0) = xmlNodes.Attributes.GetNamedItem("ItemName").Value
            rowX(4)(0) = xmlNodes.Attributes.GetNamedItem("ItemCategory").Value
        Next
    End Sub

    ''' <summary>
    ''' Lists an identified object and adds it to the item document with a slot. For a chest scan
    ''' the slot is 99 for items directly in the chest and 1 for items inside containers within it.
    ''' Other scans use the index of the pack slot holding the item, or the one-argument AddToXml
    ''' when no slot matches. Containers and foci are neither listed nor added.
    ''' </summary>
    Private Sub AddToItemList(ByRef tWO As WorldObject)
        Try
            Dim iIcon As Integer
            Select Case tWO.ObjectClass
                'Dont pad the list with Containers
                Case ObjectClass.Container, ObjectClass.Foci
                    Exit Sub
                Case Else
                    With listItems.Add
                        .Item(0)(0) = 0
                        .Item(1)(0) = tWO.Id
                        iIcon = tWO.Values(LongValueKey.Icon)
                        If Not iIcon = 0 Then
                            iIcon += &H6000000
                            .Item(2)(1) = iIcon
                        End If
                        .Item(3)(0) = tWO.Values(StringValueKey.Name)
                        .Item(4)(0) = impDescriptions.GetCategoryName(tWO.Values(LongValueKey.Category))
                    End With

                    If impGlobals.curType = "CHEST" Then
                        'Dont save the chest contents in Individual PACK XML
                        Trace.WriteLine("CHEST ITEM ID'd")
                        If tWO.Container = ChestID Then
                            ItemDisplay.AddToXml(tWO, String.Format("Chest {0}", ChestID), 99S)
                        Else
                            ItemDisplay.AddToXml(tWO, String.Format("Chest {0}", ChestID), 1S)
                        End If
                    Else 'Determine Pack the Item is located in
                        Dim iCont As Integer = tWO.Container
                        Dim iX As Short = -1
                        Dim tX As Short = 0
                        ' Finds the first of the nine slots whose PackID equals the item's
                        ' container. Slot 0 matches items held directly by the character id.
                        While tX <= 8S
                            If tglPacks(tX).PackID = iCont Then
                                iX = tX
                                Exit While
                            End If
                            tX += 1S
                        End While
                        If Not iX = -1 Then
                            ItemDisplay.AddToXml(tWO, "", iX)
                        Else
                            ItemDisplay.AddToXml(tWO)
                        End If
                    End If

            End Select
        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Add to List - " & ex.Message & ex.StackTrace & " - " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless a scan is running. After the flag drops, a late reply for the old head
    ''' is handled as an ordinary ident in ACWorld_ChangeObject, not as scan progress.
    ''' </summary>
    Private Sub CancelActions()
        If ProccessingID Then
            ProccessingID = False
            IDQueue.Clear()
            If impGlobals.impSettings.ChatOutput Then AddChat("Identification Cancelled.", 5)
        End If
    End Sub

    ''' <summary>
    ''' Slots that are not real packs are ignored. If every real pack is enabled, the result is True
    ''' and the pack scan covers the whole inventory. With one of three side packs switched off, it
    ''' is False and the scan is partial.
    ''' </summary>
    Private Function CheckFullScan() As Boolean
        Dim FullPackScan As Boolean = True
        For Each PackT As StructPackScan In tglPacks
            If PackT.Scan = False AndAlso PackT.isPack Then
                FullPackScan = False
                Exit For
            End If
        Next
        Return FullPackScan
    End Function

    ''' <summary>
    ''' For FULL the whole inventory is walked; otherwise each enabled real pack goes through
    ''' BuildContainerScanQueue. The result is True for FULL, and for a partial scan only if at
    ''' least one selected pack had contents. An exception is traced and the flag gathered so far is
    ''' returned.
    ''' </summary>
    Private Function BuildPackScanQueue() As Boolean
        Dim queueBuilt As Boolean = False
        Try
            If impGlobals.curType = "FULL" Then
                Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Start Scan - Full Scan")

                'Setup the Query
                Dim invContents As WorldObjectCollection = ACWorld.GetInventory
                queueBuilt = True

                'Add items to the Queue
                If impGlobals.impSettings.IDSmartScan Then
                    Dim IdData As Long = 0
                    For Each testWO As WorldObject In invContents
                        IdData = testWO.Values(LongValueKey.Category)
                        ' With SmartScan on, only items whose category bits all lie inside
                        ' impSmartIDMask are queued, and any other item is listed without asking
                        ' the server. Category &H2 passes; &H10 does not, because bit 4 is
                        ' outside the mask.
                        If ((IdData And impGlobals.impSmartIDMask) = IdData) Then
                            If testWO.HasIdData Then
                                AddToItemList(testWO)
                            Else
                                IDQueue.EnQueue(testWO.Id)
                            End If
                        Else
                            AddToItemList(testWO)
                        End If
                    Next
                Else
                    ' Without smart scan, every item that lacks ident data is queued.
                    For Each testWO As WorldObject In invContents
                        If testWO.HasIdData Then
                            AddToItemList(testWO)
                        Else
                            IDQueue.EnQueue(testWO.Id)
                        End If
                    Next
                End If
            Else

                Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Start Scan - Partial Pack")

                For Each tmpPack As StructPackScan In tglPacks
                    'Add any Backpacks or Containers that we want to scan to Process Queue
                    'Check that the Pack currently has a confermed - Selected Status
                    If (tmpPack.Scan AndAlso tmpPack.isPack) Then
                        'We are chedcing for a Sub-Pack
                        If BuildContainerScanQueue(tmpPack.PackID) Then
                            queueBuilt = True
                        End If
                    End If
                Next

            End If
        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Build Pack Scan - " & ex.Message & ex.StackTrace)
        End Try
        Return queueBuilt
    End Function

    ''' <summary>
    ''' Nested containers are walked recursively and their contents join the same queue, but for
    ''' the main pack, whose side packs are scanned through their own slots. The return value
    ''' reflects only whether this container itself had any contents.
    ''' </summary>
    Private Function BuildContainerScanQueue(cGUID As Integer) As Boolean
        Dim Pack As WorldObjectCollection = ACWorld.GetByContainer(cGUID)
        If Pack.Count > 0 Then
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Adding Container to ID Queue")
            ' Smart mode checks ident data before the mask here, the reverse of the full scan,
            ' with the same outcome. An item is queued only if it lacks ident data and all its
            ' category bits fall inside impSmartIDMask.
            If impGlobals.impSettings.IDSmartScan Then
                Dim IdData As Long = 0
                For Each testWO As WorldObject In Pack
                    If testWO.ObjectClass = ObjectClass.Container Then
                        ' Nested containers are not listed themselves; only their contents reach
                        ' the list or the queue.
                        If cGUID <> ACCharacter.Id Then BuildContainerScanQueue(testWO.Id)
                    Else
                        If testWO.HasIdData Then
                            AddToItemList(testWO)
                        Else
                            IdData = testWO.Values(LongValueKey.Category)
                            If ((IdData And impGlobals.impSmartIDMask) = IdData) Then
                                IDQueue.EnQueue(testWO.Id)
                            Else
                                AddToItemList(testWO)
                            End If
                        End If
                    End If
                Next
            Else
                For Each tmpWO As WorldObject In Pack
                    If tmpWO.ObjectClass = ObjectClass.Container Then
                        If cGUID <> ACCharacter.Id Then BuildContainerScanQueue(tmpWO.Id)
                    Else
                        If tmpWO.HasIdData Then
                            AddToItemList(tmpWO)
                        Else
                            IDQueue.EnQueue(tmpWO.Id)
                        End If
                    End If
                Next
            End If
            Return True
        End If
        Return False
    End Function

    Private Sub AddChat(ByVal sText As String, ByVal iColor As Integer, Optional ByVal iWindow As Integer = 1)
        ' Every message gets the shared chat prefix. The window is 1 unless the caller passes the
        ' saved ChatWindow.
        ACHooks.AddChatText(impGlobals.impChatPrefix & sText, iColor, iWindow)
    End Sub
#End Region

#Region "Character Filter"
    Private Sub ACCharacter_Login(ByVal sender As Object, ByVal e As Decal.Adapter.Wrappers.LoginEventArgs) _
    Handles ACCharacter.Login
        ' Login only traces; setup waits for LoginComplete.
        Trace.WriteLine("Character - " & e.Id)
    End Sub

    Private Sub ACCharacter_LoginComplete(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles ACCharacter.LoginComplete
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Login Complete - Begin")
        Try
            ' Server and player are cached for the saved file name. The flag is set before
            ' UpdatePacks, which does nothing while it is False.
            impGlobals.curServer = ACCharacter.Server
            impGlobals.curPlayer = ACCharacter.Name
            LoginComplete = True

            UpdatePacks()

        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "Login Complete - " & ex.Message & ex.StackTrace)
        End Try
        Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel = TraceLevel.Verbose, "Login Complete - Complete")
    End Sub
#End Region

#Region "World Filter"
    Private Sub ACWorld_ChangeObject(ByVal sender As Object, ByVal e As Decal.Adapter.Wrappers.ChangeObjectEventArgs) Handles ACWorld.ChangeObject
        Try
            If LoginComplete Then
                Dim tmpWO As WorldObject = e.Changed

                Select Case e.Change
                    Case WorldChangeType.IdentReceived
                        If ProccessingID Then
                            ' During a scan, an ident for any object other than the queue head is
                            ' dropped. Replies for other objects therefore never advance the
                            ' queue.
                            If (Not tmpWO.Id = IDQueue.Peek()) Then Exit Sub
                            AddToItemList(tmpWO)

                            ' The head is removed only after the item is listed. The next request
                            ' then goes out for the new head.
                            IDQueue.DeQueue()

                            prgActionMeter.Value += 1
                            lblListCnt.Text = listItems.RowCount & " of " & IDCount

                            'There is no more items in the IDQueue, this implies end of Process
                            If (IDQueue.Count = 0) Then
                                If impGlobals.impSettings.ChatOutput Then AddChat("ID Complete.", 5)
                                If impGlobals.impSettings.SaveOnID Then SaveScanXML()
                                ProccessingID = False
                                IDQueue.Clear()
                            Else
                                ACHooks.RequestId(IDQueue.Peek())
                            End If
                        Else
                            ' Outside a scan, a received ident can be echoed to chat, copied to
                            ' the clipboard, or both. When the description is empty and the
                            ' object's value is above 0, a value line goes to chat instead, with
                            ' salvage workmanship in brackets when present.
                            If (impGlobals.impSettings.IDToChat OrElse impGlobals.impSettings.IDToClipboard) Then
                                Dim tmpDescrip As String

                                tmpDescrip = impDescriptions.GenerateDescription(tmpWO, impGlobals.impSettings.IDActualData, True, True)
                                If tmpDescrip.Length > 0 Then
                                    If impGlobals.impSettings.IDToChat AndAlso impGlobals.impSettings.ChatOutput Then AddChat(tmpWO.Name & " - " & tmpDescrip, impGlobals.impSettings.ChatColour, impGlobals.impSettings.ChatWindow)
                                    If impGlobals.impSettings.IDToClipboard Then
                                        ' The clipboard is cleared before the new text is set.
                                        My.Computer.Clipboard.Clear()
                                        My.Computer.Clipboard.SetText(tmpDescrip)
                                    End If
                                ElseIf (impGlobals.impSettings.IDToChat AndAlso tmpWO.Values(LongValueKey.Value) > 0) Then
                                    Dim iValue As Integer = tmpWO.Values(LongValueKey.Value)
                                    Dim dValue As Double
                                    If tmpWO.Exists(DoubleValueKey.SalvageWorkmanship, dValue) Then
                                        If impGlobals.impSettings.ChatOutput Then AddChat(tmpWO.Name & " - " & "Value: " & iValue.ToString & " (" & dValue & ")", impGlobals.impSettings.ChatColour, impGlobals.impSettings.ChatWindow)
                                    Else
                                        If impGlobals.impSettings.ChatOutput Then AddChat(tmpWO.Name & " - " & "Value: " & iValue.ToString, impGlobals.impSettings.ChatColour, impGlobals.impSettings.ChatWindow)
                                    End If
                                End If
                            End If
                        End If
                    Case WorldChangeType.StorageChange
                        ' Pack slots are rebuilt when a container or focus changes storage while
                        ' held directly by the character, or when it is one of the tracked packs.
                        If ((tmpWO.ObjectClass = ObjectClass.Container) Or (tmpWO.ObjectClass = ObjectClass.Foci)) Then
                            If tmpWO.Container = ACCharacter.Id Then
                                UpdatePacks()
                            Else
                                For Each tPack As StructPackScan In tglPacks
                                    ' UpdatePacks runs once for each slot whose PackID matches.
                                    If (tPack.PackID = tmpWO.Id) Then
                                        UpdatePacks()
                                    End If
                                Next
                            End If
                        End If

                End Select

            End If
        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= TraceLevel.Error, "ChangeObject - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    Private Sub ACWorld_CreateObject(sender As Object, e As Decal.Adapter.Wrappers.CreateObjectEventArgs) _
    Handles ACWorld.CreateObject
        ' A new container or focus held directly by the character triggers a rebuild of the pack
        ' slots.
        If LoginComplete Then
            Dim tWO As WorldObject = e.[New]
            If ((tWO.Container = ACCharacter.Id) AndAlso ((tWO.ObjectClass = ObjectClass.Container) Or (tWO.ObjectClass = ObjectClass.Foci))) Then
                UpdatePacks()
            End If
        End If
    End Sub

    Private Sub ACWorld_ReleaseObject(sender As Object, e As Decal.Adapter.Wrappers.ReleaseObjectEventArgs) _
    Handles ACWorld.ReleaseObject
        ' Releasing a container or focus held directly by the character also triggers a rebuild of
        ' the pack slots.
        If LoginComplete Then
            Dim tWO As WorldObject = e.Released
            If ((tWO.Container = ACCharacter.Id) AndAlso ((tWO.ObjectClass = ObjectClass.Container) Or (tWO.ObjectClass = ObjectClass.Foci))) Then
                UpdatePacks()
            End If
        End If
    End Sub
#End Region

#Region "Command Line"
    Private Sub Plugin_CommandLineText(sender As Object, e As Decal.Adapter.ChatParserInterceptEventArgs) Handles MyBase.CommandLineText
        ' The text is lowercased and every space is removed, so "/imp full" and "@IMP  Full"
        ' become "/impfull" and "@impfull". The first four characters are then dropped, leaving
        ' "full".
        Dim rawCommand As String = e.Text.ToLower
        Dim bValid As Boolean = False
        rawCommand = rawCommand.Replace(" ", "")

        If rawCommand.StartsWith("/imp") OrElse rawCommand.StartsWith("@imp") Then

            ' Any text starting with /imp or @imp is eaten, so it does not reach chat. "/imp"
            ' alone or "/impx" is reported as invalid.
            e.Eat = True
            rawCommand = rawCommand.Substring(4)
            Select Case rawCommand
                Case "cancel"
                    bValid = True
                    CancelActions()
                Case "full"
                    bValid = True
                    BeginScan(eScanType.eFull)
                Case "pack"
                    bValid = True
                    BeginScan(eScanType.ePack)
                Case "type"
                    bValid = True
                    BeginScan(eScanType.eType)
                Case "chest"
                    bValid = True
                    BeginScan(eScanType.eChest)
                Case "save"
                    bValid = True
                    SaveScanXML()
                ' Prints the lines of the help data's "help" entry in their colours.
                Case "help"
                    bValid = True
                    For Each helpLine As ChatHelpLine In impDescriptions.chatHelp.GetByID("help").HelpText
                        AddChat(helpLine.Text, helpLine.Colour)
                    Next
            End Select

            If Not bValid Then AddChat("Invalid Command [" & e.Text & "]", 6)
        End If
    End Sub
#End Region

    Private Sub ACCharacter_Logoff(ByVal sender As Object, ByVal e As Decal.Adapter.Wrappers.LogoffEventArgs) Handles ACCharacter.Logoff
        ' World handlers and UpdatePacks do nothing until the next LoginComplete.
        LoginComplete = False
    End Sub
End Class
