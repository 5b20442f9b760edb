' Shows a file dialog from a view resource in which the user browses ready drives and folders to
' pick a directory, an XML file, or a name to save under. Open loads the view, wires the control
' events, sets the title and button text for the DialogType, and lists DialogPath. ListFiles fills
' the list and then calls LookinRequery, which rebuilds the look-in choice from the drives and the
' folders of CurrentPath. Choosing a row or a look-in entry changes CurrentPath and lists it
' again. Both buttons end in Close, which passes txtFile.Text on for Directory and SaveFile
' dialogs and disposes the view.
Imports System.IO
Imports Decal.Adapter
Imports Decal.Adapter.Wrappers

Class FileOpenView

    ''' <summary>
    ''' Open uses the value to pick the title and button text, and Close uses it to pick the result
    ''' call; Directory also hides file rows and copies CurrentPath into txtFile.
    ''' </summary>
    Enum DialogType
        Directory = 1
        OpenFile = 2
        SaveFile = 3
    End Enum

#Region " Views and Controls "

    Private myView As ViewWrapper
    Private cmbLookin As ChoiceWrapper
    Private lblSelectType As StaticWrapper
    Private lstFiles As ListWrapper
    Private txtFile As TextBoxWrapper
    Private cmdOpen As PushButtonWrapper
    Private cmdCancel As PushButtonWrapper

#End Region

#Region " Globals "

    ''' <summary>
    ''' The folder being listed. onFileSelect keeps a trailing backslash on it, and LookinRequery
    ''' takes the drive root as the text up to and including the first backslash.
    ''' </summary>
    Friend CurrentPath As String = ""
    Private DialogSenderID As Integer
    Private SelectType As DialogType
    ''' <summary>
    ''' Set while LookinRequery clears, refills and reselects cmbLookin, so that onLookin ignores
    ''' the change events this raises.
    ''' </summary>
    Private LookinUpdate As Boolean = False

#End Region

#Region " Open and close "

    ''' <summary>
    ''' senderID is kept only so that Close can return it with a chosen directory. If a named
    ''' control is missing, TryCast gives Nothing, AddHandler then throws, and the catch below logs
    ''' the error.
    ''' </summary>
    Friend Sub Open(ByVal senderID As Integer, ByVal viewType As DialogType)

        Try

            Trace.WriteLineIf(impSettings.ErrorLevel = TraceLevel.Verbose, "File Dialog - Open")

            DialogSenderID = senderID

            myView = myHost.LoadViewResource("ImpInventory.ImpFileDialog.xml")

            Trace.WriteLineIf(impSettings.ErrorLevel = TraceLevel.Verbose, "File Dialog - Controls")

            cmbLookin = TryCast(myView.Controls("cmbLookIn"), ChoiceWrapper)
            AddHandler cmbLookin.Change, AddressOf Me.onLookin

            lstFiles = TryCast(myView.Controls("lstFiles"), ListWrapper)
            AddHandler lstFiles.Selected, AddressOf Me.onFileSelect

            txtFile = TryCast(myView.Controls("txtFile"), TextBoxWrapper)
            AddHandler txtFile.End, AddressOf Me.onFileEnd

            cmdOpen = TryCast(myView.Controls("cmdOpen"), PushButtonWrapper)
            AddHandler cmdOpen.Click, AddressOf Me.onOpen

            cmdCancel = TryCast(myView.Controls("cmdCancel"), PushButtonWrapper)
            AddHandler cmdCancel.Click, AddressOf Me.onCancel

            lblSelectType = TryCast(myView.Controls("lblSelectType"), StaticWrapper)

            Trace.WriteLineIf(impSettings.ErrorLevel = TraceLevel.Verbose, "File Dialog - Setup")

            ' Each dialog starts again at DialogPath instead of wherever the previous dialog was
            ' left.
            CurrentPath = DialogPath
            Select Case viewType
                Case DialogType.Directory
                    myView.Title = "Imp File Dialog - [Select Directory]"
                    lblSelectType.Text = "Directory"
                    cmdOpen.Text = "Select"
                Case DialogType.OpenFile
                    myView.Title = "Imp File Dialog - [Open File]"
                Case DialogType.SaveFile
                    myView.Title = "Imp File Dialog - [Save File]"
                    cmdOpen.Text = "Save"
            End Select
            ' This must be set before ListFiles, because the file rows and the txtFile copy in
            ' LookinRequery both depend on it.
            SelectType = viewType

            ListFiles()

            myView.Activate()

        Catch exp As Exception
            Trace.WriteLineIf(impSettings.ErrorLevel >= TraceLevel.Error, "File Dialog Open - " & exp.Message & exp.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' cancel skips the result calls. txtFile.Text is read before the view is disposed.
    ''' </summary>
    Friend Sub Close(ByVal cancel As Boolean)

        Try

            If Not cancel Then
                Select Case SelectType
                    Case DialogType.Directory
                        self.UpdateFilePath(DialogSenderID, txtFile.Text)
                    Case DialogType.SaveFile
                        self.SaveXMLBrowse(txtFile.Text)
                End Select
            End If

            Trace.WriteLineIf(impSettings.ErrorLevel = TraceLevel.Verbose, "File Dialog - Close")

            myView.Dispose()

        Catch exp As Exception
            Trace.WriteLineIf(impSettings.ErrorLevel >= TraceLevel.Error, "File Dialog Close - " & exp.Message & exp.StackTrace)
        End Try

    End Sub

#End Region

#Region " Methods "

    Private Sub ListFiles()

        Try

            Trace.WriteLineIf(impSettings.ErrorLevel = TraceLevel.Verbose, "List Files - " & CurrentPath)

            ' The list is cleared first so that rows from the previous folder don't pile up.
            lstFiles.Clear()
            ' get current directory
            Dim dir As DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(CurrentPath)
            Dim directoryList As DirectoryInfo() = dir.GetDirectories("*", SearchOption.TopDirectoryOnly)

            Dim newRow As Decal.Adapter.Wrappers.ListRow
            ' At a drive root no ".." row is added; for "C:\", dir.Name and dir.Root.Name are both
            ' "C:\".
            If dir.Name <> dir.Root.Name Then
                newRow = lstFiles.Add()
                ' Column 0 gets a fixed number, column 1 the name, and column 2 the "[Directory]"
                ' marker that onFileSelect tests to tell folder rows from file rows.
                newRow(0)(1) = 100667416
                newRow(1)(0) = ".."
                newRow(2)(0) = "[Directory]"
            End If

            ' List Directories
            For Each directory As DirectoryInfo In directoryList
                newRow = lstFiles.Add()
                newRow(0)(1) = 100667416
                newRow(1)(0) = directory.Name
                newRow(2)(0) = "[Directory]"
            Next

            ' List Files
            If SelectType <> DialogType.Directory Then
                ' Only .xml files directly in this folder are listed, and only when the dialog is
                ' not picking a directory.
                Dim fileList As FileInfo() = dir.GetFiles("*.xml")

                For Each file As FileInfo In fileList
                    If Not file.Name = "" Then
                        newRow = lstFiles.Add()
                        newRow(0)(1) = 100669874
                        newRow(1)(0) = file.Name
                        ' Shows the day first and uses a 12-hour clock with AM/PM.
                        newRow(2)(0) = file.LastWriteTime.ToString("dd/MM/yyyy" & " hh:mm tt")
                    End If
                Next
            End If

            LookinRequery()

        Catch exp As Exception
            Trace.WriteLineIf(impSettings.ErrorLevel >= TraceLevel.Error, "File Dialog List - " & exp.Message & exp.StackTrace)
            ' A folder that cannot be read still gets its look-in entries, so its parents
            ' can be chosen there.
            LookinRequery()
        End Try

    End Sub

    Private Sub LookinRequery()

        Try

            Trace.WriteLineIf(impSettings.ErrorLevel = TraceLevel.Verbose, "Lookin Update")
            LookinUpdate = True
            ' For "C:\Games\Data\" this gives "C:\". A path with no backslash gives "", which
            ' matches no drive, so drivePosition stays 0.
            Dim rootPath As String = Me.CurrentPath.Substring(0, Me.CurrentPath.IndexOf("\") + 1)
            Dim drivePosition As Integer = 0
            cmbLookin.Clear()

            ' set drive properties in lookin choice
            ' get drives
            Dim driveArray As DriveInfo() = DriveInfo.GetDrives()
            ' for every drive in the array
            For Each drive As DriveInfo In driveArray
                ' only removable, fixed and network drives
                Select Case drive.DriveType
                    ' Empty cases fall out of the Select, so network, removable and fixed drives
                    ' carry on and every other type is skipped.
                    Case DriveType.Network
                    Case DriveType.Removable
                    Case DriveType.Fixed
                    Case Else
                        Continue For
                End Select

                ' if drive is ready for access
                If drive.IsReady Then
                    ' The shown text is the drive name and its volume label; the data is the drive
                    ' name, which onLookin makes the new CurrentPath.
                    cmbLookin.Add(drive.Name & " [" & drive.VolumeLabel & "]", drive.Name)
                    If drive.Name = rootPath Then
                        drivePosition = cmbLookin.Count - 1
                        If Not drive.Name = Me.CurrentPath Then
                            Dim remainder As String = Me.CurrentPath.Substring(Me.CurrentPath.IndexOf("\") + 1)
                            Dim part As String = ""
                            Dim level As Integer = 0
                            ' Each entry's data is the path up to its own folder, built level by
                            ' level, so a folder name met twice in the path keeps its own place.
                            Dim folderPath As String = rootPath
                            If remainder.EndsWith("\") Then
                                remainder = remainder.Substring(0, remainder.Length - 1)
                            End If
                            ' For "C:\Games\Data\" the remainder is "Games\Data". The first pass
                            ' adds five spaces plus "Games" with data "C:\Games". The second adds
                            ' seven spaces plus "Data" with data "C:\Games\Data" and makes that
                            ' entry the one to select.
                            Do While Not remainder.Length = 0
                                If remainder.Contains("\") Then
                                    part = remainder.Substring(0, remainder.IndexOf("\"))
                                    remainder = remainder.Substring(remainder.IndexOf("\") + 1)
                                    ' Folder data has no trailing backslash, which onFileSelect
                                    ' allows for when it appends a child folder.
                                    cmbLookin.Add(Space(5 + (level * 2)) & part, folderPath & part)
                                    folderPath &= part & "\"
                                Else
                                    cmbLookin.Add(Space(5 + (level * 2)) & remainder, folderPath & remainder)
                                    drivePosition = cmbLookin.Count - 1
                                    remainder = ""
                                End If
                                level += 1
                            Loop
                        End If
                    End If
                End If

            Next
            ' Selects the deepest folder entry, or the drive itself at its root, or the first
            ' entry if no drive matched.
            cmbLookin.Selected = drivePosition
            ' In directory mode the text box always holds the folder being shown, which Close then
            ' returns.
            If SelectType = DialogType.Directory Then txtFile.Text = CurrentPath
            LookinUpdate = False

        Catch exp As Exception
            ' The flag is cleared on failure too; otherwise every later look-in change would be
            ' ignored.
            LookinUpdate = False
            Trace.WriteLineIf(impSettings.ErrorLevel >= TraceLevel.Error, "File Dialog List - " & exp.Message & exp.StackTrace)
        End Try

    End Sub

#End Region

#Region " Events "

    Private Sub onLookin(ByVal sender As Object, ByVal e As IndexChangeEventArgs)

        ' An Index of -1 means nothing is chosen. Changes raised while LookinRequery refills the list
        ' are also skipped.
        If e.Index > -1 AndAlso Not LookinUpdate Then

            Trace.WriteLineIf(impSettings.ErrorLevel = TraceLevel.Verbose, "Lookin - " & e.Index.ToString)
            ' The data stored by LookinRequery is a drive or folder path, and it becomes the
            ' folder that is listed.
            CurrentPath = cmbLookin.Data.Item(e.Index).ToString
            ListFiles()

        End If

    End Sub

    Private Sub onFileSelect(ByVal sender As Object, ByVal e As ListSelectEventArgs)

        Try
            ' Rows are told apart by the column 2 marker written in ListFiles.
            If lstFiles(e.Row)(2)(0).ToString() = "[Directory]" Then
                If lstFiles(e.Row)(1)(0).ToString = ".." Then
                    ' DirectoryInfo("C:\Games\Data\").Parent.FullName is "C:\Games", so a
                    ' backslash is added. ".." is never listed at a root, so Parent is not Nothing
                    ' here.
                    Dim working As New DirectoryInfo(CurrentPath)
                    If working.Parent.FullName.EndsWith("\") Then
                        CurrentPath = working.Parent.FullName
                    Else
                        CurrentPath = working.Parent.FullName & "\"
                    End If
                Else
                    ' Works whether or not CurrentPath ends in a backslash; for example "C:\Games"
                    ' plus "Data" gives "C:\Games\Data\".
                    If CurrentPath.EndsWith("\") Then
                        CurrentPath = CurrentPath & lstFiles(e.Row)(1)(0).ToString & "\"
                    Else
                        CurrentPath = CurrentPath & "\" & lstFiles(e.Row)(1)(0).ToString & "\"
                    End If
                End If
                ListFiles()
            Else
                ' A file row puts its name without the extension into txtFile; for example
                ' "items.xml" becomes "items".
                txtFile.Text = Path.GetFileNameWithoutExtension(lstFiles(e.Row)(1)(0).ToString)
            End If
        Catch exp As Exception
            Trace.WriteLineIf(impSettings.ErrorLevel >= TraceLevel.Error, "File Dialog List Change - " & exp.Message & exp.StackTrace)
        End Try

    End Sub

    Private Sub onFileEnd(ByVal sender As Object, ByVal e As TextBoxEndEventArgs)
    End Sub

    ''' <summary>
    ''' The Open, Select or Save button; its text depends on the dialog type.
    ''' </summary>
    Private Sub onOpen(ByVal sender As Object, ByVal e As ControlEventArgs)

        Me.Close(False)

    End Sub

    Private Sub onCancel(ByVal sender As Object, ByVal e As ControlEventArgs)

        Me.Close(True)

    End Sub

#End Region

End Class
