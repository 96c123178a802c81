' Stands in for the host game's media: fills its three archives with the placeholder files for
' the models, materials and sounds of a CMediaList.
Public Class CHostMedia

    Public Const C_MATERIALSARCHIVE As String = "source materials.gcf"
    Public Const C_MODELSARCHIVE As String = "source models.gcf"
    Public Const C_SOUNDSARCHIVE As String = "source sounds.gcf"

    ''' <summary>
    ''' Writes the three archives into archiveFolder: each model's .mdl, .vvd and .dx80.vtx under
    ''' models/, its materials' .vmt and .vtf under materials/ with those of the levels' faces
    ''' (blank grey), and each sound under sound/ (a silent .mp3 for an .mp3 name, a silent .wav
    ''' otherwise).
    ''' </summary>
    Public Shared Sub WriteArchives(ByVal archiveFolder As String, ByVal list As CMediaList)
        Dim materials As New CGCFWriter(1)
        Dim models As New CGCFWriter(2)
        Dim sounds As New CGCFWriter(3)

        For Each box As CMediaList.CBoxModel In list.Models.Values
            Dim baseName As String = box.m_path.Substring(0, box.m_path.Length - ".mdl".Length)
            models.AddFile(box.m_path, CPlaceholderFiles.BuildMDL(box))
            models.AddFile(baseName & ".vvd", CPlaceholderFiles.BuildVVD(box))
            models.AddFile(baseName & ".dx80.vtx", CPlaceholderFiles.BuildVTX(box))

            For Each part As CMediaList.CBoxPart In box.m_parts
                Dim material As String = CPlaceholderFiles.TextureFolder(box.m_path) & part.m_textureName
                materials.AddFile("materials/" & material & ".vmt", CPlaceholderFiles.BuildVMT(material))
                materials.AddFile("materials/" & material & ".vtf", CPlaceholderFiles.BuildVTF(part.m_color))
            Next
        Next

        For Each material As String In list.Materials
            materials.AddFile("materials/" & material & ".vmt", CPlaceholderFiles.BuildVMT(material))
            materials.AddFile("materials/" & material & ".vtf", CPlaceholderFiles.BuildVTF(Color.Gray))
        Next

        For Each soundPath As String In list.Sounds
            If soundPath.EndsWith(".mp3") Then
                sounds.AddFile("sound/" & soundPath, CPlaceholderFiles.BuildMP3())
            Else
                sounds.AddFile("sound/" & soundPath, CPlaceholderFiles.BuildWAV())
            End If
        Next

        materials.Write(Path.Combine(archiveFolder, C_MATERIALSARCHIVE))
        models.Write(Path.Combine(archiveFolder, C_MODELSARCHIVE))
        sounds.Write(Path.Combine(archiveFolder, C_SOUNDSARCHIVE))
    End Sub

End Class
