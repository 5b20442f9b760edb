Imports System.IO
Imports Xunit

''' <summary>
''' Each test drives the plug-in through Game and checks what the host printed for the typed
''' commands. Tests that need lists on disk start from GameWithSavedLists, which leaves a FULL, a
''' PACK and a CHEST list of the player, plus extra files.
''' </summary>
Public Class ListTests
    ''' <summary>
    ''' Saves a full list, a pack list and a chest list, adds a list of another player and of
    ''' another server and a file without Items, then starts a new game that finds them.
    ''' </summary>
    Private Shared Function GameWithSavedLists() As Game
        ' The Using block quits the first game before its files are copied and edited, and the new
        ' game below reads them at start. The three saves give, in turn, Stubton-Tester-FULL.xml,
        ' Stubton-0x1B58-CHEST.xml for chest 7000 (0x1B58 is 7000 in hexadecimal) and
        ' Stubton-Tester-PACK.xml once cmdPack0 is clicked.
        Using game As New Game()
            game.Run("/imp pack", "reply", "/imp save", "open 7000", "/imp chest", "reply", "/imp save", "click cmdPack0", "/imp pack", "/imp save")
        End Using
        Dim full As String = File.ReadAllText(Path.Combine(Game.SavedFiles, "Stubton-Tester-FULL.xml"))
        ' The same list under another player of the same server, so the search list holds two
        ' players' files.
        File.WriteAllText(Path.Combine(Game.SavedFiles, "Stubton-Alt-FULL.xml"), full.Replace("PlayerName=""Tester""", "PlayerName=""Alt"""))
        ' The contents still say player Tester; only the file name gives another server, and the
        ' server filter goes by that name.
        File.WriteAllText(Path.Combine(Game.SavedFiles, "Elsewhere-Tester-FULL.xml"), full)
        File.WriteAllText(Path.Combine(Game.SavedFiles, "Stubton-Junk-FULL.xml"), "<Other/>")
        Return New Game(keepFiles:=True)
    End Function

    <Fact>
    Public Sub SearchFileListFollowsItsFilters()
        Using game As Game = GameWithSavedLists()
            Dim shown As String = game.Run("show cmbSearchXML")
            ' Row 0 is always the entry that searches every file; the rows after it read "display
            ' name = file name".
            Assert.Contains("0: (Search All XMLS) = ALL", shown)
            Assert.Contains(": Tester = Stubton-Tester-FULL.xml", shown)
            Assert.Contains(": Alt = Stubton-Alt-FULL.xml", shown)
            Assert.Contains(": 0x1B58 = Stubton-0x1B58-CHEST.xml", shown)
            ' With the default filters only FULL and CHEST lists of the current server are listed,
            ' so PACK and the other server's file are missing.
            Assert.DoesNotContain("PACK", shown)
            Assert.DoesNotContain("Elsewhere", shown)
            Assert.DoesNotContain("Junk", shown)
            ' The checkbox states pile up through the test: chest stays off for the checks below.
            Assert.DoesNotContain("CHEST", game.Run("check chkIncludeChest off", "show cmbSearchXML"))
            ' With the type filter off, the type becomes part of the display name, as in
            ' Tester-PACK.
            Assert.Contains(": Tester-PACK = Stubton-Tester-PACK.xml", game.Run("check chkFilterIDType off", "show cmbSearchXML"))
            ' With the server filter off too, the server prefix is also shown, so
            ' Stubton-Tester-PACK.xml reads Stubton-Tester-PACK.
            shown = game.Run("check chkFilterServer off", "show cmbSearchXML")
            Assert.Contains(": Elsewhere-Tester-FULL = Elsewhere-Tester-FULL.xml", shown)
            Assert.Contains(": Stubton-Tester-PACK = Stubton-Tester-PACK.xml", shown)
        End Using
    End Sub

    <Fact>
    Public Sub LoadSortClearAndSaveAList()
        Using game As Game = GameWithSavedLists()
            Dim choice As String = game.Run("show cmbSearchXML")
            ' Takes the one character before ": Tester = " as the row number. For example, "2:
            ' Tester = Stubton-Tester-FULL.xml" gives "2". This holds only while the row number
            ' has one digit.
            Dim index As String = choice.Substring(choice.IndexOf(": Tester = ") - 1, 1)
            ' The full list holds the 10 items that the scans report as "of 10".
            Assert.Contains("10 rows", game.Run("choose cmbSearchXML " & index, "click cmdLoadXML", "show listItems"))
            ' Name order puts Amber first and Steel Breastplate last, at row 9 of 10.
            Dim shown As String = game.Run("click cmdSortName", "show listItems")
            Assert.Contains("0: 0 | 6010 | icon 0x6000BC2 | Amber | Gems", shown)
            Assert.Contains("9: 0 | 6002 | icon 0x6000BBA | Steel Breastplate | Armor", shown)
            ' Category order puts Armor first and Tinkering last.
            shown = game.Run("click cmdSortCat", "show listItems")
            Assert.Contains("0: 0 | 6002 | icon 0x6000BBA | Steel Breastplate | Armor", shown)
            Assert.Contains("9: 0 | 6005 | icon 0x6000BBD | Salvaged Iron | Tinkering", shown)
            ' Slot order moves the Gold Ring to the top and the breastplate to row 3.
            shown = game.Run("click cmdSortSlot", "show listItems")
            Assert.Contains("0: 0 | 6007 | icon 0x6000BBF | Gold Ring | Jewel.", shown)
            Assert.Contains("3: 0 | 6002 | icon 0x6000BBA | Steel Breastplate | Armor", shown)
            game.Run("type txtSaveXML Sorted", "click cmdSaveXML")
            Dim saved As String = File.ReadAllText(Path.Combine(Game.SavedFiles, "Sorted.xml"))
            ' The saved file keeps the order on screen, not the order of the scan.
            Assert.True(saved.IndexOf("Gold Ring") < saved.IndexOf("Iron Sword") AndAlso saved.IndexOf("Iron Sword") < saved.IndexOf("Steel Breastplate"))
            ' Clearing with a row selected must empty the details list and the count label as well
            ' as the item list.
            shown = game.Run("select listItems 0", "click cmdClearViewer", "show listItems", "show listDisplay", "show lblListCnt")
            Assert.Contains("listItems (37): 0 rows", shown)
            Assert.Contains("listDisplay (51): 0 rows", shown)
            ' Nothing may follow the label's "(38): " before the newline, so the label is empty.
            Assert.Contains("lblListCnt (38): " & Environment.NewLine, shown)
        End Using
    End Sub

    <Fact>
    Public Sub SearchFindsItemsByNameDescriptionAndSpells()
        Using game As Game = GameWithSavedLists()
            ' With Clear On Search off, the first search of a start adds to the empty list.
            Dim shown As String = game.Run("check chkClearOnSearch off", "type txtSearch iRoN", "show listItems")
            Assert.Contains("4 rows", shown)
            Assert.Contains("| Iron Sword |", shown)
            ' Found items show their file's player.
            Assert.Contains("Owner: Alt", game.Run("select listItems 3", "show listDisplay"))
            ' With clearing on and an empty search text, the list still shows four rows.
            Assert.Contains("4 rows", game.Run("check chkClearOnSearch on", "type txtSearch ", "show listItems"))
            Assert.Contains("0 rows", game.Run("type txtSearch yellow", "show listItems"))
            ' cmdSearch runs the last typed text again, here with descriptions included.
            Assert.Contains("2 rows", game.Run("check chkSearchDesc on", "click cmdSearch", "show listItems"))
            ' With clearing off, the two rows found again are added to the two already listed,
            ' giving 4, so repeats are kept.
            Assert.Contains("4 rows", game.Run("check chkClearOnSearch off", "click cmdSearch", "show listItems"))
            ' Only spells are searched here; both words match three items.
            shown = game.Run("check chkClearOnSearch on", "check chkSearchName off", "check chkSearchDesc off", "check chkSearchSpells on", "type txtSearch fire protection", "show listItems")
            Assert.Contains("3 rows", shown)
            Assert.Contains("| Steel Breastplate |", shown)
            Assert.Contains("| Silver Bracelet |", shown)
            ' With names, descriptions and spells all off, nothing can match.
            Assert.Contains("0 rows", game.Run("check chkSearchSpells off", "click cmdSearch", "show listItems"))
        End Using
    End Sub

    <Fact>
    Public Sub SearchFolderIsChosenInTheFolderDialog()
        ' The trailing "/" is kept so that file names can be joined to the folder by plain
        ' concatenation.
        Dim other As String = Path.Combine(Path.GetTempPath(), "ImpSearchFolder") & "/"
        Directory.CreateDirectory(other)
        Using game As Game = GameWithSavedLists()
            File.Copy(Path.Combine(Game.SavedFiles, "Stubton-Tester-FULL.xml"), other & "Stubton-Found-FULL.xml", True)
            Assert.Contains("Saved Files", game.Run("click cmdLoadPath", "show txtFile"))
            ' A folder that does not exist is refused with a chat message, and the search folder
            ' stays as it was.
            Assert.Contains("Invalid Directory - [/no/such/folder]", game.Run("type txtFile /no/such/folder", "click cmdOpen"))
            Dim shown As String = game.Run("click cmdLoadPath", "type txtFile " & other.TrimEnd("/"c), "click cmdOpen", "show cmbSearchXML")
            Assert.Contains("Directory Changed To - [" & other & "]", shown)
            ' Only the new folder's file is listed, at row 1 after the search-all row.
            Assert.Contains("1: Found = Stubton-Found-FULL.xml", shown)
            Assert.DoesNotContain("Tester", shown)
            Assert.Contains("10 rows", game.Run("choose cmbSearchXML 1", "click cmdLoadXML", "show listItems"))
        End Using
    End Sub

    <Fact>
    Public Sub OptionsAreKeptAcrossAStart()
        ' Nineteen checkboxes; each is flipped from whatever state the game starts it in.
        Dim boxes As String() = {"chkSmartID", "chkItemIDActual", "chkItemIDChat", "chkItemIDClipboard", "chkChatOutput", "chkSaveViewPosition",
            "chkSearchName", "chkSearchDesc", "chkSearchSpells", "chkFilterServer", "chkFilterIDType", "chkClearOnSearch", "chkIncludeChest",
            "chkAutoSave", "chkPrefixServer", "chkSuffixType", "chkSaveXML", "chkSaveHTML", "chkSaveText"}
        Dim before As New List(Of String)
        ' The settings start with view position saving on, and a position of 50 down and 60
        ' across.
        Using game As New Game("<SaveViewPosition>true</SaveViewPosition><MainViewTop>50</MainViewTop><MainViewLeft>60</MainViewLeft>")
            For Each box In boxes
                Dim shown As String = game.Run("show " & box)
                before.Add(shown)
                ' A box showing ": on" gets "off", and any other box gets "on".
                game.Run("check " & box & If(shown.Contains(": on"), " off", " on"))
            Next
            game.Run("choose cmbChatWindow 3")
        End Using
        ' The settings file is read after the first game has quit through Dispose.
        Dim saved As String = File.ReadAllText(Game.SettingsFile)
        ' The starting position values are still written out, although the loop turned
        ' chkSaveViewPosition off.
        Assert.Contains("<MainViewTop>50</MainViewTop>", saved)
        Assert.Contains("<MainViewLeft>60</MainViewLeft>", saved)
        Using game As New Game(keepFiles:=True)
            For i As Integer = 0 To boxes.Length - 1
                Dim shown As String = game.Run("show " & boxes(i))
                ' Each box must come back as the opposite of its first state: a box first on must
                ' now be off.
                Assert.Equal(before(i).Contains(": on"), shown.Contains(": off"))
            Next
            Assert.Contains("cmbChatWindow (69): selected 3", game.Run("show cmbChatWindow"))
        End Using
    End Sub

    <Fact>
    Public Sub ChatCommandsAndUnfinishedControlsAnswer()
        Using game As New Game()
            Dim shown As String = game.Run("/imp help")
            ' The help heading comes in colour 14 and the command lines in colour 5.
            Assert.Contains("chat(window 1, colour 14): [Imp] - Imp Inventory commands (/imp or @imp):", shown)
            Assert.Contains("chat(window 1, colour 5): [Imp] - /imp pack - scan the chosen packs", shown)
            ' The @imp prefix is accepted like /imp, and an unknown command is echoed back in
            ' colour 6.
            Assert.Contains("chat(window 1, colour 6): [Imp] - Invalid Command [@imp dance]", game.Run("@imp dance"))
            ' Chat that is not an /imp command goes to chat unchanged.
            Assert.Contains("chat: /tell Lord Stub hello", game.Run("/tell Lord Stub hello"))
            shown = game.Run("check chkItemTrade on", "choose cmbPostXML 0", "click cmdPostXML", "click cmdPostURL", "click cmdMarkAll")
            ' Splitting on the message gives one more piece than there are matches: five answers
            ' give six pieces.
            Assert.Equal(5, shown.Split({"[Imp] - Comming Soon"}, StringSplitOptions.None).Length - 1)
        End Using
    End Sub
End Class
