Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Tests of the pack buttons, the scan modes, the replies to identify requests and the item
''' descriptions.
''' </summary>
Public Class ScanTests
    <Fact>
    Public Sub PackSlotsFollowThePacksOfTheMainPack()
        Using game As New Game()
            Assert.Contains("cmdPack0 (2): background 0x600127E", game.Run("show cmdPack0"))
            Assert.Contains("cmdPack1 (3): background 0x6000FA1, images 0x0 0x0", game.Run("show cmdPack1"))
            Assert.Contains("images 0x60011F8 0x60011F8", game.Run("click cmdPack1", "show cmdPack1"))
            Assert.Contains("images 0x0 0x0", game.Run("click cmdPack1", "show cmdPack1"))
            ' The focus fills slot 3 but is no pack to leave out.
            Assert.Contains("cmdPack3 (5): background 0x6000FA3, images 0x0 0x0", game.Run("click cmdPack3", "show cmdPack3"))
            ' Once 5002 is moved into 5001, slot 2 shows no pack. A click on the empty slot sets
            ' no images but a Teal matte.
            Assert.Contains("cmdPack2 (4): background 0x0, images 0x0 0x0, matte Teal", game.Run("move 5002 5001 4", "click cmdPack2", "show cmdPack2"))
            Assert.Contains("cmdPack2 (4): background 0x6000FA2", game.Run("move 5002 1000 1", "show cmdPack2"))
            ' Creating object 5005 fills slot 4, and releasing it empties the slot again.
            Assert.Contains("cmdPack4 (6): background 0x6000FA5", game.Run("create 5005", "show cmdPack4"))
            Assert.Contains("cmdPack4 (6): background 0x0", game.Run("release 5005", "show cmdPack4"))
        End Using
    End Sub

    <Fact>
    Public Sub PackScanListsKnownItemsAtOnceAndEachReplyThenSaves()
        ' Saving on completion of an ID is on, so the list is written without /imp save.
        Using game As New Game("<SaveOnID>true</SaveOnID>")
            Dim shown As String = game.Run("/imp pack", "show lblListCnt", "show prgActionMeter")
            ' Three of the ten items are already identified and listed at once; the other 10 − 3 =
            ' 7 become requests on the meter.
            Assert.Contains("lblListCnt (38): 3 of 10", shown)
            Assert.Contains("prgActionMeter (39): 0 of 7 (max 7)", shown)
            ' "reply 1" answers one request: 3 + 1 = 4 listed, and 1 of 7 done.
            shown = game.Run("reply 1", "show lblListCnt", "show prgActionMeter", "show listItems")
            Assert.Contains("lblListCnt (38): 4 of 10", shown)
            Assert.Contains("prgActionMeter (39): 1 of 7", shown)
            Assert.Contains("3: 0 | 6001 | icon 0x6000BB9 | Iron Sword | Melee", shown)
            ' A bare reply answers every pending request and ends the scan.
            Assert.Contains("[Imp] - ID Complete.", game.Run("reply"))
            Assert.True(File.Exists(Path.Combine(Game.SavedFiles, "Stubton-Tester-FULL.xml")))

            ' Leaving Pack B out scans the main pack's own items and Pack A, each once.
            shown = game.Run("click cmdPack2", "/imp pack", "show lblListCnt", "show listItems")
            ' Once the scan is done, the label gives a plain count instead of "x of y".
            Assert.Contains("lblListCnt (38): 7 Items", shown)
            Assert.Equal(1, Regex.Matches(shown, "Scroll of Strength Self I").Count)
            ' A scan with a pack left out is saved with the type PACK.
            Dim saved As String = File.ReadAllText(Path.Combine(Game.SavedFiles, "Stubton-Tester-PACK.xml"))
            Assert.Contains("Type=""PACK""", saved)
            For Each packBItem In {"Ivory Wand", "Salvaged Iron", "Longbow"}
                Assert.DoesNotContain(packBItem, shown)
                Assert.DoesNotContain(packBItem, saved)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FullScanAsksOnlyForSmartCategoriesWhenSmartIdIsOn()
        Using game As New Game()
            ' The salvage bag's category lies outside the smart mask: it is listed unasked.
            Assert.Contains("3 of 10", game.Run("/imp full", "show lblListCnt"))
            ' The scan is cancelled so the next full scan starts from scratch.
            game.Run("/imp cancel")
            ' With smart ID off, the salvage bag is asked for too, so one item fewer (3 − 2 = 1)
            ' is listed unasked.
            Assert.Contains("2 of 10", game.Run("check chkSmartID off", "/imp full", "show lblListCnt"))
        End Using
    End Sub

    <Fact>
    Public Sub TypeScanTakesTheChosenTypes()
        Using game As New Game()
            game.Run("check chkTypeScan on")
            For i As Integer = 2 To 8
                ' Clicking cmdType2 to cmdType8 turns those seven types off.
                game.Run("click cmdType" & i)
            Next
            ' Left: armour (cmdType0) and clothing (cmdType1).
            Dim shown As String = game.Run("click cmdStartScan", "reply", "show listItems")
            Assert.Contains("2 rows", shown)
            Assert.Contains("Steel Breastplate", shown)
            Assert.Contains("Linen Shirt", shown)
            ' With the last two types off as well, nothing is chosen, and no scan starts.
            Assert.Contains("No Items Selected For Identification.", game.Run("click cmdType0", "click cmdType1", "/imp type"))
        End Using
    End Sub

    <Fact>
    Public Sub ChestScanFilesItemsUnderTheOpenChest()
        Using game As New Game()
            ' No chest is open yet, so the chest command finds nothing to identify.
            Assert.Contains("No Items Selected For Identification.", game.Run("/imp chest"))
            ' One of the chest's three items is known at once.
            Assert.Contains("1 of 3", game.Run("open 7000", "check chkChestScan on", "click cmdStartScan", "show lblListCnt"))
            ' The Mace's imbue is one the imbue list lacks; the Mace is still in the list.
            Dim shown As String = game.Run("reply", "select listItems 2", "show listDisplay")
            Assert.Contains("Mace", shown)
            ' Items found in the chest give the chest, by its number, as their owner.
            Assert.Contains("Owner: Chest 7000", shown)
            Assert.Contains("Uses: 3 of 5", game.Run("select listItems 0", "show listDisplay"))
            game.Run("/imp save")
            ' The chest list's file name carries 0x1B58, which is 7000 in hexadecimal.
            Assert.True(File.Exists(Path.Combine(Game.SavedFiles, "Stubton-0x1B58-CHEST.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub CancelEndsTheScanAndLaterRepliesAreIdentifications()
        Using game As New Game()
            ' Cancels after one of the seven replies.
            Assert.Contains("[Imp] - Identification Cancelled.", game.Run("/imp pack", "reply 1", "click cmdCancelScan"))
            Dim shown As String = game.Run("reply", "show listItems")
            ' A reply after the cancel still describes the item in chat. The list stays at 3 + 1 =
            ' 4 rows: those listed at once, plus the one answered before the cancel.
            Assert.Contains("Steel Breastplate - AL 200", shown)
            Assert.Contains("4 rows", shown)
        End Using
    End Sub

    <Fact>
    Public Sub ScanModeCheckboxesActAsOneChoice()
        Using game As New Game()
            Dim shown As String = game.Run("check chkChestScan on", "show chkPackScan", "show chkChestScan", "show chkTypeScan")
            ' Checking the chest box clears the other two, like one choice out of three.
            Assert.Contains("chkPackScan (11): off", shown)
            Assert.Contains("chkChestScan (12): on", shown)
            Assert.Contains("chkTypeScan (13): off", shown)
        End Using
    End Sub

    <Fact>
    Public Sub IdentifyingAnItemWritesItsDescriptionToChatAndClipboard()
        ' The chat colour comes from the settings file.
        Using game As New Game("<ChatColour>9</ChatColour>")
            ' With actual figures on, the damage keeps its decimals: 15.75.
            Assert.Contains("chat(window 1, colour 9): [Imp] - Iron Sword - 15.75 - 21 S CS (40) +10A +5D Mana 600 1/20 Diff 120 Blood Drinker I 2500p Iron Tinks: 2", game.Run("ident 6001"))
            ' The clipboard gets the description without the chat prefix or the item name.
            Assert.Equal("15.75 - 21 S CS (40) +10A +5D Mana 600 1/20 Diff 120 Blood Drinker I 2500p Iron Tinks: 2", System.Windows.Forms.Clipboard.GetText())
            ' Rounded figures, in the chosen window.
            Assert.Contains("chat(window 3, colour 9): [Imp] - Iron Sword - 16 - 21 S", game.Run("check chkItemIDActual off", "choose cmbChatWindow 2", "ident 6001"))
            ' No template for salvage or gems: the value, and the workmanship where there is one.
            Assert.Contains("[Imp] - Salvaged Iron - Value: 500 (6.5)", game.Run("ident 6005"))
            ' Amber has no workmanship, so the line ends after the value. Carriage returns are
            ' removed so that either line ending passes.
            Assert.Contains("[Imp] - Amber - Value: 300" & vbLf, game.Run("ident 6010").Replace(vbCr, ""))
            ' With chat output off, identifying prints no chat line at all.
            Assert.DoesNotContain("chat", game.Run("check chkChatOutput off", "ident 6002"))
        End Using
    End Sub

    <Fact>
    Public Sub EachCategoryHasItsDescriptionTemplate()
        Using game As New Game()
            Dim shown As String = game.Run("ident 6002", "ident 6003", "ident 6007", "ident 6008", "ident 6009")
            ' The armour line gives the base AL, then the protection figures in brackets, then
            ' mana, spells and value.
            Assert.Contains("Steel Breastplate - AL 200 (240/200/160/80/80/120/100) Mana 800 1/20 Diff 150 Aluvian Impenetrability I, Fire Protection Self I 4000p Steel", shown)
            Assert.Contains("Ivory Wand - Mana 1200 F 1/33 Diff 200 R2 War Magic 300 Focus Self I, Strength Self I 6000p Ivory", shown)
            Assert.Contains("Gold Ring - Mana 400 1/50 MaD Focus Self I 3000p Gold", shown)
            Assert.Contains("Linen Shirt - Mana 300 Strength Self I 200p", shown)
            Assert.Contains("Longbow - +20.00% (35) +5A Range 85.00 1500p", shown)
            ' With actual figures off, 20.00% is shown as 20%.
            Assert.Contains("Longbow - +20% (35)", game.Run("check chkItemIDActual off", "ident 6009"))
        End Using
    End Sub

    <Fact>
    Public Sub SelectingARowShowsTheItemsDetails()
        Using game As New Game()
            ' After the scan, row 4 holds the Steel Breastplate.
            Dim shown As String = game.Run("/imp pack", "reply", "select listItems 4", "show listDisplay")
            ' Each protection is shown as its factor and the AL it gives: 200 × 1.20 = 240 for
            ' slashing, 200 × 0.50 = 100 for electrical.
            For Each line In {"0: icon 0x6000BBA | Steel Breastplate", "| Owner: Tester", "| Value: 4000   Burden: 800", "| Material: Steel (2)",
                              "| Pack: 1     Slot: 0", "| Base AL: 200", "| Slashing: 1.20 [240]", "| Electrical: 0.50 [100]",
                              "| Spells: Impenetrability I", "|         Fire Protection Self I", "| Lore: 150", "| Race: Aluvain", "| Mana: 800 1/20sec."}
                Assert.Contains(line, shown)
            Next
            shown = game.Run("select listItems 3", "show listDisplay")
            ' Damage is shown rounded, then exact in brackets: 16-21 [15.75-21].
            For Each line In {"| Pack: Main     Slot: 4", "| Damage: 16-21 [15.75-21] Slashing", "| Speed: 40", "| Att: 10.0%     Def: 5.0%",
                              "| Wield Req: Heavy Weapons 250", "| Tinker: Smith (2)"}
                Assert.Contains(line, shown)
            Next
            shown = game.Run("select listItems 6", "show listDisplay")
            ' Row 6 is an equipped item with a creator and an inscription.
            For Each line In {"| Equipped", "| SpellCraft: 250", "| Creator: Smith", "| To my liege", "| Tester"}
                Assert.Contains(line, shown)
            Next
        End Using
    End Sub
End Class

Public Class QueueListTests
    <Fact>
    Public Sub KeepsFirstInFirstOutWithoutDuplicatesAndRemovesAnywhere()
        Dim queue As New QueueList(Of Integer)
        ' The second 5 is dropped, so four ids are queued.
        For Each id In {5, 6, 5, 7, 8}
            queue.EnQueue(id)
        Next
        Assert.Equal(4, queue.Count)
        queue.Remove(5)
        queue.Remove(8)
        ' Removing an id from the middle, from the end, or one that is not queued at all, must
        ' leave the order of the rest as it was.
        queue.Remove(42)
        Assert.Equal(6, queue.DeQueue())
        queue.EnQueue(9)
        Assert.Equal(7, queue.DeQueue())
        Assert.Equal(9, queue.Peek())
        Assert.Equal(9, queue.DeQueue())
        Assert.Equal(0, queue.Count)
        ' Peek on an empty queue gives 0 (the default Integer) instead of throwing, unlike
        ' System.Collections.Generic.Queue.
        Assert.Equal(0, queue.Peek())
    End Sub
End Class
