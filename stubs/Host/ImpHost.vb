' The host program, a stand-in for Decal and the game client: mono ImpHost.exe PLUGIN.dll WORLD.xml
' loads the plug-in, then reads the player's commands from standard input until quit or its end.
Module ImpHost
    Function Main(args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: mono ImpHost.exe <path to ImpInventory.dll> <world file>")
            Return 2
        End If
        Dim session As New Decal.Adapter.HostSession(args(0), args(1), Console.Out)
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing AndAlso session.Execute(line)
            line = Console.ReadLine()
        End While
        session.Quit()
        Return 0
    End Function
End Module
