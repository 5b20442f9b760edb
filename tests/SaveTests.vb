Imports System.IO
Imports Xunit

''' <summary>
''' Tests of file names, formats, stylesheets and the save folder.
''' </summary>
Public Class SaveTests
    ''' <summary>
    ''' A path under the Saved Files folder that Game clears before each test.
    ''' </summary>
    Private Shared Function Saved(name As String) As String
        Return Path.Combine(Game.SavedFiles, name)
    End Function

    <Fact>
    Public Sub SaveCommandNamesTheFileByServerPlayerAndTypeInEachFormat()
        ' HTML output is turned on through the settings file, so one save writes .xml, .html and
        ' .txt under one base name.
        Using game As New Game("<SaveHTMLFormat>true</SaveHTMLFormat>")
            Dim shown As String = game.Run("/imp pack", "reply", "/imp save")
            ' Passes only while the default stylesheets next to the plug-in can be found.
            Assert.DoesNotContain("Template not found", shown)
            Assert.Contains("Type=""FULL""", File.ReadAllText(Saved("Stubton-Tester-FULL.xml")))
            Assert.Contains("<td>Steel Breastplate</td>", File.ReadAllText(Saved("Stubton-Tester-FULL.html")))
            Assert.Contains("Steel Breastplate [Armor] Value: 4000 Burden: 800 Material: Steel - Impenetrability I - Fire Protection Self I", File.ReadAllText(Saved("Stubton-Tester-FULL.txt")))
            ' With the prefix and suffix off, only the player's name is left as the file name, and
            ' only XML is written.
            game.Run("check chkPrefixServer off", "check chkSuffixType off", "check chkSaveHTML off", "check chkSaveText off", "/imp save")
            Assert.True(File.Exists(Saved("Tester.xml")))
            Assert.False(File.Exists(Saved("Tester.html")))
            Assert.False(File.Exists(Saved("Tester.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub SaveButtonSavesUnderTheSaveFolderOrAtAFullPath()
        Dim elsewhere As String = Path.Combine(Path.GetTempPath(), "ImpFullPath")
        Directory.CreateDirectory(elsewhere)
        File.Delete(Path.Combine(elsewhere, "Loot.xml"))
        Using game As New Game()
            game.Run("/imp pack", "reply", "type txtSaveXML Loot", "click cmdSaveXML")
            Assert.True(File.Exists(Saved("Loot.xml")))
            ' A name that starts with two backslashes is a full path.
            game.Run("type txtSaveXML \\" & elsewhere.Trim("/"c).Replace("/", "\") & "\Loot", "click cmdSaveXML")
            Assert.True(File.Exists(Path.Combine(elsewhere, "Loot.xml")))
            ' A name of only spaces; the folder is then expected to hold exactly two files.
            game.Run("type txtSaveXML  ", "click cmdSaveXML")
            Assert.Equal(2, Directory.GetFiles(Game.SavedFiles).Length)
        End Using
    End Sub

    <Fact>
    Public Sub StylesheetsOfTheFolderAreListedAndChosen()
        Dim blue As String = Path.Combine(Game.Folder, "Stylesheets", "Blue.Html.xslt")
        ' A copy of the default HTML stylesheet under another name; Finally deletes it so later
        ' tests do not list it.
        File.Copy(Path.Combine(Game.Folder, "Stylesheets", "Html.Default.xslt"), blue, True)
        Try
            ' The HTML setting names a stylesheet that exists, and the text setting names one that
            ' does not.
            Using game As New Game("<SaveXSLTHtml>Blue.Html.xslt</SaveXSLTHtml><SaveXSLTText>Gone.Text.XSLT</SaveXSLTText>")
                Dim shown As String = game.Run("show cmbHtmlXSLT", "show cmbTextXSLT")
                ' Display names drop the ".Html.xslt" ending. The stylesheet that exists is chosen
                ' at row 1, and the missing text stylesheet leaves its combo on row 0, {Default}.
                Assert.Contains("cmbHtmlXSLT (65): selected 1", shown)
                Assert.Contains("1: Blue = Blue.Html.xslt", shown)
                Assert.Contains("cmbTextXSLT (66): selected 0", shown)
                Assert.Contains("0: {Default} = Text.Default.xslt", shown)
                shown = game.Run("/imp pack", "reply", "check chkSaveHTML on", "/imp save")
                Assert.True(File.Exists(Saved("Stubton-Tester-FULL.html")))
                ' The combo shows the default, yet saving still looks for the stylesheet named in
                ' the settings and reports it missing.
                Assert.Contains("Gone.Text.XSLT Template not found!", shown)
                ' Choosing row 0 puts the default stylesheet into effect, and the text file is
                ' written.
                game.Run("choose cmbTextXSLT 0", "/imp save")
                Assert.True(File.Exists(Saved("Stubton-Tester-FULL.txt")))
            End Using
        Finally
            File.Delete(blue)
        End Try
    End Sub

    <Fact>
    Public Sub SaveBrowseSavesWhereTheDialogSays()
        Using game As New Game()
            ' A subfolder, so that the dialog lists a directory row.
            Directory.CreateDirectory(Path.Combine(Game.SavedFiles, "Older"))
            game.Run("/imp pack", "reply", "/imp save")
            Dim shown As String = game.Run("click cmdSaveBrowse", "show cmdOpen", "show lstFiles")
            Assert.Contains("cmdOpen (5): Save", shown)
            ' The dialog lists ".." first, then folders, then files, each with its own icon.
            Assert.Contains("0: icon 0x6001018 | .. | [Directory]", shown)
            Assert.Contains("1: icon 0x6001018 | Older | [Directory]", shown)
            Assert.Contains("2: icon 0x60019B2 | Stubton-Tester-FULL.xml |", shown)
            ' Selecting a file puts its name into txtFile without the .xml ending.
            Assert.Contains("txtFile (4): Stubton-Tester-FULL" & Environment.NewLine, game.Run("select lstFiles 2", "show txtFile"))
            File.Delete(Saved("Stubton-Tester-FULL.xml"))
            game.Run("click cmdOpen")
            Assert.True(File.Exists(Saved("Stubton-Tester-FULL.xml")))
            ' If the extension were doubled, a name such as Stubton-Tester-FULL.xml.xml would
            ' contain ".xml.".
            Assert.DoesNotContain(".xml.", String.Join("|", Directory.GetFiles(Game.SavedFiles)))
            game.Run("click cmdSaveBrowse", "type txtFile Browsed", "click cmdOpen")
            Assert.True(File.Exists(Saved("Browsed.xml")))
            ' After a save the dialog is closed, so its text box no longer exists.
            Assert.Contains("error: No control txtFile", game.Run("show txtFile"))
            game.Run("click cmdSaveBrowse", "type txtFile Cancelled", "click cmdCancel")
            ' Cancel closes the dialog without writing the typed name.
            Assert.False(File.Exists(Saved("Cancelled.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub FileDialogWalksFoldersAndDrives()
        Using game As New Game()
            Directory.CreateDirectory(Path.Combine(Game.SavedFiles, "Older"))
            ' Row 1 is the Older folder; inside it only ".." is listed.
            Dim shown As String = game.Run("click cmdSaveBrowse", "select lstFiles 1", "show lstFiles")
            Assert.Contains("1 rows", shown)
            ' Two ".." steps lead from Older to Saved Files, then to its parent, where Saved Files
            ' is listed.
            Assert.Contains("| Saved Files | [Directory]", game.Run("select lstFiles 0", "select lstFiles 0", "show lstFiles"))
            shown = game.Run("show cmbLookIn")
            ' The first look-in entry is the file system root "/".
            Assert.Contains("0: / [/] = /", shown)
            shown = game.Run("choose cmbLookIn 0", "show lstFiles")
            Assert.DoesNotContain("| .. |", shown)
            ' The root has no ".." row. The check expects a tmp folder there, as on a Unix-like
            ' system.
            Assert.Contains("| tmp | [Directory]", shown)
        End Using
    End Sub

    <Fact>
    Public Sub SaveFolderIsTypedOrChosenInTheDialog()
        Dim other As String = Path.Combine(Path.GetTempPath(), "ImpSaveFolder") & "/"
        Directory.CreateDirectory(other)
        File.Delete(other & "Stubton-Tester-FULL.xml")
        Using game As New Game()
            Dim stored As String = game.Run("show txtSaveDir")
            ' A folder that does not exist, and empty text, are both refused, and the box goes
            ' back to the stored folder.
            Assert.Equal(stored, game.Run("type txtSaveDir /no/such/folder", "show txtSaveDir"))
            Assert.Equal(stored, game.Run("type txtSaveDir ", "show txtSaveDir"))
            ' A folder typed without its trailing separator still takes the files.
            game.Run("type txtSaveDir " & other.TrimEnd("/"c), "/imp pack", "reply", "/imp save")
            ' other ends in "/", so the concatenation names the file inside the typed folder.
            Assert.True(File.Exists(other & "Stubton-Tester-FULL.xml"))
            ' The folder dialog opens on the current save folder, shown with its trailing
            ' separator.
            Assert.Contains("txtFile (4): " & other, game.Run("click cmdSaveDir", "show txtFile"))
            Assert.Contains("Invalid Directory - [/no/such/folder]", game.Run("type txtFile /no/such/folder", "click cmdOpen"))
            Dim folder As String = Game.Folder.TrimEnd("/"c)
            ' A folder chosen in the dialog is stored with a trailing "/" added.
            Assert.Contains("Directory Changed To - [" & folder & "/]", game.Run("click cmdSaveDir", "type txtFile " & folder, "click cmdOpen"))
            Assert.Contains("txtSaveDir (60): " & folder & "/", game.Run("show txtSaveDir"))
        End Using
    End Sub
End Class
