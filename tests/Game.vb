Imports System.IO
Imports Decal.Adapter

' No two tests share the plug-in at once: it keeps its settings and lists in shared state and files.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A player at the host program: starts the plug-in in the host stand-in on the example world,
''' with no settings file and no saved lists left from another test, and types commands.
''' </summary>
Friend Class Game
    Implements IDisposable

    Friend Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Friend Shared ReadOnly SettingsFile As String = Path.Combine(Folder, "ImpSettings.XML")
    Friend Shared ReadOnly SavedFiles As String = Path.Combine(Folder, "Saved Files")
    Private ReadOnly Output As New StringWriter
    Friend ReadOnly Session As HostSession

    ''' <summary>
    ''' settingsXml: the elements of an ImpSettings.XML to start with, if any; keepFiles: start with
    ''' the settings and lists that the last game left.
    ''' </summary>
    Friend Sub New(Optional settingsXml As String = Nothing, Optional keepFiles As Boolean = False)
        If Directory.Exists(SavedFiles) AndAlso Not keepFiles Then Directory.Delete(SavedFiles, True)
        If Not keepFiles Then File.Delete(SettingsFile)
        If settingsXml IsNot Nothing Then File.WriteAllText(SettingsFile, "<ObjSettings>" & settingsXml & "</ObjSettings>")
        Session = New HostSession(Path.Combine(Folder, "ImpInventory.dll"), Path.Combine(Folder, "world.xml"), Output)
    End Sub

    ''' <summary>Types the lines and returns what the host printed for them.</summary>
    Friend Function Run(ParamArray lines As String()) As String
        Output.GetStringBuilder().Clear()
        For Each line In lines
            Session.Execute(line)
        Next
        Return Output.ToString()
    End Function

    Friend Sub Dispose() Implements IDisposable.Dispose
        Session.Quit()
    End Sub
End Class
