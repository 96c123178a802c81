''' <summary>
''' Writes the three placeholder archives once, with the host media generator, into a folder of
''' its own.
''' </summary>
Public Class MediaArchivesFixture
    Implements IDisposable

    Public ReadOnly m_folder As String = Path.Combine(Path.GetTempPath(), "medialibrarytests_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly m_game As CGame

    Public Sub New()
        Dim list As New CMediaList()
        list.AddModel("models/props_junk/wood_crate001a.mdl")
        list.AddModel("models/humans/group01/female_01.mdl")
        list.AddSound("music/memory_theme.wav")
        list.AddSound("weapons/explode3.wav")
        CHostMedia.WriteArchives(m_folder, list)
        m_game = ContentOf(m_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_folder, True)
    End Sub
End Class

''' <summary>
''' The media library as the program calls it: filled from the archives, then asked for models,
''' materials and sounds by the names the program uses.
''' </summary>
Public Class MediaLibraryTests
    Implements IClassFixture(Of MediaArchivesFixture)

    Private ReadOnly m_archives As MediaArchivesFixture

    Public Sub New(ByVal archives As MediaArchivesFixture)
        m_archives = archives
        Dim sError As String = ""
        Assert.True(CMediaLibrary.FillLibrary(m_archives.m_game, Nothing, False, sError), sError)
    End Sub

    Private Shared Function NewDevice() As Device
        Return New Device(0, DeviceType.Hardware, New Control(), CreateFlags.SoftwareVertexProcessing, New PresentParameters())
    End Function

    <Fact>
    Public Sub FillLibraryIndexesModelsMaterialsAndSounds()
        Assert.NotNull(CMediaLibrary.GetModelLibraryEntry("models/props_junk/wood_crate001a.mdl"))
        Assert.NotNull(CMediaLibrary.GetModelLibraryEntry("models/humans/group01/female_01.mdl"))

        Dim material As CMaterialLibraryEntry = CMediaLibrary.f_GetMaterial("models/props_junk/wood_crate001a")
        Assert.NotNull(material)
        Assert.Equal(4, material.m_width)
        Assert.Equal(4, material.m_height)

        Assert.NotNull(CMediaLibrary.GetSoundMemoryStream("weapons/explode3.wav"))
    End Sub

    <Fact>
    Public Sub CreateNewModelByNameGivesTheBoxWithOneTexturePerMaterial()
        Dim sError As String = "left from an earlier call"
        Dim model As CModel = CMediaLibrary.CreateNewModelByName("models/humans/group01/female_01.mdl", ECullBackFaces.CANCOLLIDE, NewDevice(), sError)

        Assert.NotNull(model)
        Assert.Equal("", sError)
        Assert.Equal(EModelType.Mesh, model.m_type)
        ' The placeholder person is a box 32 x 32 x 72 centred on the origin.
        Assert.True((model.m_bbMin - New Vector3(-16, -16, -36)).Length < 0.001F)
        Assert.True((model.m_bbMax - New Vector3(16, 16, 36)).Length < 0.001F)
        Assert.Equal(CSng(Math.Sqrt(16 * 16 + 16 * 16 + 36 * 36)), model.m_boundingRadius, 3)
        Assert.Equal(1, model.m_Materials.Count)
        Assert.Equal(1, model.m_Textures.Count)
        Assert.NotNull(model.m_Textures(0))

        ' The mesh holds the box: a ray down the Z axis meets its top.
        Dim hit As IntersectInformation
        Assert.True(model.m_Mesh.Intersect(New Vector3(0, 0, 100), New Vector3(0, 0, -1), hit))
        Assert.Equal(64.0F, hit.Dist, 3)
    End Sub

    <Fact>
    Public Sub UnknownModelGivesNothingAndAnError()
        Dim sError As String = ""
        Assert.Null(CMediaLibrary.CreateNewModelByName("models/no_such_thing.mdl", 0, NewDevice(), sError))
        Assert.NotEqual("", sError)

        ' A config key that is not there gives the name Nothing.
        sError = ""
        Assert.Null(CMediaLibrary.CreateNewModelByName(Nothing, 0, NewDevice(), sError))
        Assert.NotEqual("", sError)
    End Sub

    <Fact>
    Public Sub GetSoundMemoryStreamReturnsTheSoundsBytesOrNothing()
        ' The program asks with a leading backslash, as CMemory does for its theme.
        Dim stream As MemoryStream = CMediaLibrary.GetSoundMemoryStream("\music\memory_theme.wav")
        Assert.NotNull(stream)
        Assert.Equal(CPlaceholderFiles.BuildWAV(), stream.ToArray())

        Assert.Null(CMediaLibrary.GetSoundMemoryStream("\music\no_such_theme.wav"))
    End Sub

End Class
