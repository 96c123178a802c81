' Stands in for the host game's media: writes its three archives, "source materials.gcf",
' "source models.gcf" and "source sounds.gcf", with placeholder content.
Module Program

    ''' <summary>
    ''' HostMedia.exe archiveFolder configFile [levelsFolder]
    ''' Writes the archives into archiveFolder (the install folder with the archive folder that
    ''' MainForm.Initialize appends), holding every model and sound that the config file, the
    ''' program's code and the level files name.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: HostMedia.exe archiveFolder configFile [levelsFolder]")
            Return 2
        End If

        Dim levels As String = Nothing
        If args.Length > 2 Then levels = args(2)

        Dim list As New CMediaList()
        list.AddCodeNames()
        list.ReadConfig(args(1))
        If levels IsNot Nothing Then list.ScanLevels(levels)

        CHostMedia.WriteArchives(args(0), list)
        Console.WriteLine("Wrote " & list.Models.Count & " models and " & list.Sounds.Count & " sounds to " & args(0))
        Return 0
    End Function

End Module
