''' <summary>
''' What the tests of the program share: its folder, the placeholder archives that start.sh
''' writes from its config (written once per test run), the globals MainForm sets up, and
''' reflection on the program's private members.
''' </summary>
Public Module ProgramFixture

    ''' <summary>
    ''' 001_CratesandBarrels/src, found upwards from the tests' own folder.
    ''' </summary>
    Public ReadOnly ProgramFolder As String = FindProgramFolder()
    Public ReadOnly ConfigFile As String = Path.Combine(ProgramFolder, "config", "config.cfg")
    Private m_archives As String

    Private Function FindProgramFolder() As String
        Dim folder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(folder.FullName, "001_CratesandBarrels"))
            folder = folder.Parent
        End While
        Return Path.Combine(folder.FullName, "001_CratesandBarrels", "src")
    End Function

    ''' <summary>
    ''' The folder of the program's placeholder archives, written on the first call and deleted
    ''' when the test process ends.
    ''' </summary>
    Public Function ProgramArchives() As String
        If m_archives Is Nothing Then
            Dim folder As String = Path.Combine(Path.GetTempPath(), "programtests_" & Guid.NewGuid().ToString("N"))
            Dim list As New CMediaList()
            list.AddCodeNames()
            list.ReadConfig(ConfigFile)
            list.ScanLevels(Path.Combine(ProgramFolder, "levels"))
            CHostMedia.WriteArchives(folder, list)
            ' The tests may run in an app domain of their own, unloaded before the process ends.
            Dim remove As EventHandler = Sub() If Directory.Exists(folder) Then Directory.Delete(folder, True)
            AddHandler AppDomain.CurrentDomain.DomainUnload, remove
            AddHandler AppDomain.CurrentDomain.ProcessExit, remove
            m_archives = folder
        End If
        Return m_archives
    End Function

    ''' <summary>
    ''' A game whose content files are the three archives in folder.
    ''' </summary>
    Public Function ContentOf(ByVal folder As String) As CGame
        Dim content As New CGame()
        For Each archive As String In {CHostMedia.C_MATERIALSARCHIVE, CHostMedia.C_MODELSARCHIVE, CHostMedia.C_SOUNDSARCHIVE}
            content.m_gameContentFiles.Add(Path.Combine(folder, archive))
        Next
        Return content
    End Function

    ''' <summary>
    ''' The media library filled from the program's archives, and the globals MainForm sets up.
    ''' The form itself is not made; the device's window only lends its client size (clientSize
    ''' when given), which the orthographic projection reads.
    ''' </summary>
    Public Sub SetUpGlobals(Optional ByVal clientSize As Size = Nothing)
        MFCore.Globals.g_InstallDirectory = ProgramFolder
        Dim sError As String = ""
        Assert.True(CMediaLibrary.FillLibrary(ContentOf(ProgramArchives()), Nothing, False, sError), sError)

        G.g_Console = New CConsole()
        G.g_config = New CConfig(ConfigFile)
        Assert.True(G.g_config.ReadConfigFile(sError), sError)
        Dim window As New Control()
        If Not clientSize.IsEmpty Then window.ClientSize = clientSize
        G.g_Device = New Device(0, DeviceType.Hardware, window, CreateFlags.SoftwareVertexProcessing, New PresentParameters())
        G.g_ObjectManager = New CObjectManager()
        G.g_SoundManager = New CSoundManager()
        G.g_GUIManager = New CGUIManager()
        G.g_player = New CPlayer()
        G.g_BaseForm = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(MainForm)), MainForm)
        GC.SuppressFinalize(G.g_BaseForm)
        G.g_elapsedTime = 0
        G.g_deltaTime = 0
        CBaseGame.FillGameNames()
    End Sub

    ''' <summary>
    ''' The level state and fire requests are shared by all games; a game that has ended leaves
    ''' the state at LevelDone.
    ''' </summary>
    Public Sub ResetLevelState()
        GetType(CBaseGame).GetField("m_levelState", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, ELevelState.LevelDone)
        CBaseGame.m_requestFireWeaponPrimary = False
        CBaseGame.m_requestFireWeaponSecondary = False
    End Sub

    ''' <summary>
    ''' The field name of t or of one of its base types, private or not.
    ''' </summary>
    Public Function FieldOf(ByVal t As Type, ByVal name As String) As FieldInfo
        While t IsNot Nothing
            Dim f As FieldInfo = t.GetField(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public)
            If f IsNot Nothing Then Return f
            t = t.BaseType
        End While
        Throw New MissingFieldException(name)
    End Function

End Module

''' <summary>
''' A test class for one game: the program set up by SetUpGlobals, and the game the test class
''' makes as MainForm makes it on Start Game! and hands to Start, driven frame by frame. The
''' program's classes are Friend, so the test class keeps its own typed field of the game.
''' </summary>
Public MustInherit Class GameTests
    Implements IDisposable

    Protected Const C_FRAME As Single = 0.02F
    Private m_running As CBaseGame
    ''' <summary>
    ''' Whether Frame updates the object manager before the game.
    ''' </summary>
    Protected m_updateObjects As Boolean

    Protected Sub New(Optional ByVal clientSize As Size = Nothing)
        SetUpGlobals(clientSize)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        G.g_ObjectManager.PurgeAllObjects()
    End Sub

    Protected Sub Start(ByVal game As Object)
        Dim sError As String = ""
        m_running = CType(game, CBaseGame)
        m_running.m_scoreMultiplier = 1
        Assert.True(m_running.Startup(sError), sError)
    End Sub

    ''' <summary>
    ''' The game's field name (or its base types').
    ''' </summary>
    Protected Function FieldOf(ByVal name As String) As FieldInfo
        Return ProgramFixture.FieldOf(m_running.GetType(), name)
    End Function

    Protected Shared Function FieldOf(ByVal t As Type, ByVal name As String) As FieldInfo
        Return ProgramFixture.FieldOf(t, name)
    End Function

    Protected Function GetField(Of T)(ByVal name As String) As T
        Return CType(FieldOf(name).GetValue(m_running), T)
    End Function

    Protected Sub SetField(ByVal name As String, ByVal value As Object)
        FieldOf(name).SetValue(m_running, value)
    End Sub

    Protected Function CallPrivate(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Try
            Return m_running.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(m_running, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Protected Sub Frame()
        G.g_deltaTime = C_FRAME
        G.g_elapsedTime += C_FRAME
        If m_updateObjects Then G.g_ObjectManager.OnFrameUpdate()
        m_running.OnFrameUpdate()
    End Sub

    Protected Sub RunFor(ByVal seconds As Single)
        Dim endTime As Single = G.g_elapsedTime + seconds
        While G.g_elapsedTime < endTime
            Frame()
        End While
    End Sub

    ''' <summary>
    ''' Start Game!, then Get Ready until it ends (or for readyTime seconds, when given).
    ''' </summary>
    Protected Sub StartRound(Optional ByVal readyTime As Single = 0)
        CBaseGame.SetInterrupt(ELevelInterrupt.StartGame)
        Frame()
        Assert.Equal(ELevelState.GetReady, m_running.LevelState)
        If readyTime > 0 Then
            RunFor(readyTime)
        Else
            While m_running.LevelState = ELevelState.GetReady
                Frame()
            End While
        End If
        Assert.Equal(ELevelState.Running, m_running.LevelState)
    End Sub

End Class
