Imports System.IO
Imports Xunit

''' <summary>
''' Starts a game from a settings snippet, checks that two options report their state, switches one
''' option on, and checks the settings file written once the game is disposed.
''' </summary>
Public Class StartupTests
    <Fact>
    Public Sub OptionsShowTheSettingsFileAndAChangeIsSavedAtQuit()
        Using game As New Game("<ChatOutput>false</ChatOutput><SearchDescription>false</SearchDescription>")
            Assert.Contains("chkChatOutput (30): off", game.Run("show chkChatOutput"))
            ' SmartID is absent from the snippet, so "on" here comes from a default.
            Assert.Contains("chkSmartID (26): on", game.Run("show chkSmartID"))
            game.Run("check chkSearchDesc on")
        End Using
        ' The file is read only after the Using block has ended.
        Dim saved As String = File.ReadAllText(Game.SettingsFile)
        Assert.Contains("<SearchDescription>true</SearchDescription>", saved)
        ' The untouched ChatOutput value must survive the save.
        Assert.Contains("<ChatOutput>false</ChatOutput>", saved)
    End Sub
End Class
