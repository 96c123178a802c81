Imports System.IO
Imports System.Threading
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports CratesandBarrels.Org.Mentalis.Utilities
Imports MFCore

Public Class MainForm

#Region "Declarations"

    ' KEEP STORED CONSTRUCTOR COORDINATES
    Private m_ViewDirection As EViewDirection = EViewDirection.RIGHT

    ' GAME TIMER DECLARATIONS
    Private m_stopWatch As StopWatch
    ''' <summary>
    ''' Both are in clock units (Peek times 0.0001). m_offsetTime only ever grows and holds the
    ''' total time spent paused.
    ''' </summary>
    Private m_pauseTime As Single
    Private m_offsetTime As Single
    Private m_pauseGame As Boolean = False

    ' Control state variables
    Private m_KeysPressed As New List(Of Keys)

    ' Whether or not we are in the rendering loop
    Private m_inRenderLoop As Boolean

    ' FPS variables
    Private m_frameRateWindowStart As Single
    ''' <summary>
    ''' m_LastFrameRate holds the finished window's count and m_framesInWindow the running one.
    ''' m_maxFrameTime is the longest delta in the current window.
    ''' </summary>
    Private m_LastFrameRate As Integer
    Private m_maxFrameTime As Single
    Private m_framesInWindow As Integer

    ' DEVICE MANAGEMENT MEMBERS
    Private m_bDeviceLost As Boolean = False

    ' DEFAULT FONT OBJECTS USED FOR SCREEN TEXT AND FONT CONVERSIONS
    Private m_graphicsEngine As CGraphicsEngine
    Private m_ScreenFont As Microsoft.DirectX.Direct3D.Font
    Private m_AlertFont As New System.Drawing.Font(Drawing.FontFamily.GenericSansSerif, 9, Drawing.FontStyle.Regular)
    Private m_BigFont As New System.Drawing.Font(Drawing.FontFamily.GenericSerif, 32, Drawing.FontStyle.Italic)
    Private m_windowLocation As Point
    Private m_windowSize As Size
    Private m_activated As Boolean = True

    ' Game / Lobby
    Private m_gameState As EGameState = EGameState.None
    ''' <summary>
    ''' In this file m_gameState is only ever read. Screens and commands ask for a change by
    ''' setting m_idealGameState, and the frame update calls ManageGameState each unpaused
    ''' frame.
    ''' </summary>
    Friend m_idealGameState As EGameState = EGameState.InLobby
    Friend m_chosenGameDetails As GameDetails
    Private m_controlGroup As EActiveControlGroup = EActiveControlGroup.NewGame
    Friend m_activeGame As CBaseGame
    Private m_lobby As CLobby

#End Region

#Region "Properties"

    Friend ReadOnly Property CameraPosition() As Vector3
        Get
            ' Falls back to the lobby whenever no game is in play, including during a level
            ' load.
            If Not m_activeGame Is Nothing AndAlso m_gameState = EGameState.InPlay Then
                Return m_activeGame.CameraPosition
            End If
            Return m_lobby.CameraPosition
        End Get
    End Property

    Friend ReadOnly Property ViewMatrix() As Matrix
        Get
            If Not m_activeGame Is Nothing AndAlso m_gameState = EGameState.InPlay Then
                Return m_activeGame.ViewMatrix
            End If
            Return m_lobby.ViewMatrix
        End Get
    End Property

    Friend ReadOnly Property GameState() As EGameState
        Get
            Return m_gameState
        End Get
    End Property

#End Region

#Region "Initialization"

    Private m_aboutBox As New CAboutBox
    Private m_instructions As New CInstructions

    Public Sub New()
        InitializeComponent()
        ' Opaque skips the background fill, and AllPaintingInWmPaint ignores the erase
        ' message. Together they stop Windows Forms from painting over the Direct3D frame.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque, True)

        ' CLASSES / ENGINE INITIALIZATION

        g_ObjectManager = New CObjectManager
        ' These globals are set before Initialize, which already uses g_Console for the
        ' filesinroot message and g_SoundManager for sound setup.
        g_Console = New CConsole
        g_BaseForm = Me
        g_SoundManager = New CSoundManager
        m_graphicsEngine = New CGraphicsEngine

        ' Time object (and other useful classes) initialized
        m_stopWatch = New StopWatch
        m_stopWatch.Reset()
        g_elapsedTime = 0

        ' ENGINE & GAME INITIALISATION
        Initialize(True, ClientSize.Width, ClientSize.Height)
    End Sub

    Private Sub Initialize(ByVal windowed As Boolean, ByVal width As Integer, ByVal height As Integer)
        Randomize()

        ' SET THE CURRENT DIRECTORY SO WE CAN ACCESS FILES IN THE BASE PROJECT DIRECTORY
        Directory.SetCurrentDirectory("..\..\")
        g_InstallDirectory = Directory.GetCurrentDirectory()

        ' soundInitError starts as a real exception so that soundInitError.Message can be read
        ' after g_SoundManager.Initialize fails.
        Dim soundInitError As Exception = New Exception
        Dim sError As String = ""
        ' Any argument containing "filesinroot", in any case, turns
        ' it on. A missing registry value is then not fatal, and the archives are looked for
        ' in c:\ instead.
        Dim filesInRoot As Boolean = False
        For Each arg As String In My.Application.CommandLineArgs
            If arg.ToLower.Contains("filesinroot") Then
                filesInRoot = True
                g_Console.AddMessage("filesinroot mode enabled", EConsoleMessageType.Normal)
            End If
        Next

#Region "CONFIG -- FINAL, DO NOT MODIFY"

        ' SPLASH SCREEN
        CSplashScreen.SetStatusText("Launching...")

        ' DETERMINE SETTINGS
        If CGraphicsEngine.DetermineDefaultSettings(sError) = False Then
            FatalError("Unable to run Crates and Barrels" & vbCrLf & "Reason: " & sError)
        End If

        DeleteTempFiles()

        ' Read the registry to find out where our Steam directory is

        ' Verify that we can find half-life 2 media files
        CSplashScreen.SetStatusText("Verifying Half-Life 2 installed...")

        Dim installDirectory As String = Nothing
        Try
            ' Registry.GetValue returns Nothing when the key or value is absent. That case is
            ' handled below, not in the Catch blocks.
            installDirectory = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Valve\Steam", "InstallPath", Nothing))
        Catch sec As Security.SecurityException
            FatalError("Security exception thrown while trying to read the registry:" & vbCrLf & sec.Message)
        Catch ex As Exception
            FatalError("Exception thrown while trying to find Half-Life 2 files:" & vbCrLf & ex.Message)
        End Try

        If (installDirectory Is Nothing) AndAlso (filesInRoot = False) Then
            FatalError("You do not have Half-Life 2.")
        End If

        If filesInRoot = True Then
            installDirectory = "c:\"
        Else
            ' Archive names are appended directly to this folder, so it must end with a
            ' backslash.
            installDirectory = installDirectory & "\SteamApps\"
        End If

        ' Add the list of critical gcf files
        CSplashScreen.SetStatusText("Locating GCF files...")

        Dim l_gcfFiles As New List(Of String)
        l_gcfFiles.Add("source materials.gcf")
        l_gcfFiles.Add("source models.gcf")
        l_gcfFiles.Add("source sounds.gcf")

        ' Verify that these files are present.
        Try
            For Each gcfFilename As String In l_gcfFiles
                If Not File.Exists(installDirectory & gcfFilename) Then
                    Throw New System.Exception("Unable to find necessary .gcf file: " & installDirectory & gcfFilename)
                End If

                ' Opening for read fails with an IOException when another process holds the
                ' archive in a way that blocks this open. That is the case reported as Steam
                ' keeping it open. A missing file never reaches this line, because the Exists
                ' check throws a plain Exception that goes to the generic handler. The
                ' IOException catch must stay ahead of it.
                Dim gcfStream As New FileStream(installDirectory & gcfFilename, FileMode.Open, FileAccess.Read)

                ' Now that we've checked that the file exists, free the lock (if GCF Scape pre - loaded it, it will still have the lock and we can bypass it)
                If gcfStream IsNot Nothing Then
                    gcfStream.Close()
                    gcfStream.Dispose()
                End If
            Next

        Catch ioEx As IOException
            FatalError(ioEx.Message & vbCrLf & "Crates and Barrels cannot run because Steam has one or more GCF files open.  Close Steam and restart Crates and Barrels.")

        Catch ex As Exception
            FatalError(ex.Message)
        End Try

        ' Discover game mode held within this package, if any
        CBaseGame.FillGameNames()

        ' INITIALIZE SOUND MANAGER
        CSplashScreen.SetStatusText("Initializing sound manager...")
        If g_SoundManager.Initialize(soundInitError) = False Then FatalError(soundInitError.Message)

        ' INITIALIZE RENDER ENGINE
        CSplashScreen.SetStatusText("Initializing FaRCE...")
        If Not m_graphicsEngine.Initialize(Me, sError) Then
            ' Error message will vary based on DirectX error, so call the message internal to the GraphicsEngine object
            FatalError(sError)
        End If
        ' Handlers are attached only once the device exists. OnDeviceReset reads m_lobby when
        ' no game is in play, so no reset may happen before m_lobby is created further down.
        g_Device = m_graphicsEngine.Device
        AddHandler m_graphicsEngine.Device.DeviceLost, AddressOf OnDeviceLost
        AddHandler m_graphicsEngine.Device.DeviceReset, AddressOf OnDeviceReset
        AddHandler m_graphicsEngine.Device.Disposing, AddressOf OnDeviceDestroy

        ' SETUP DEFAULT FONT
        m_ScreenFont = New Microsoft.DirectX.Direct3D.Font(m_graphicsEngine.Device, m_AlertFont)

        ' MEMORY OBJECTS
        m_windowLocation = Me.Location
        m_windowSize = Me.ClientSize

        ' LOAD / INITIALIZE CONFIG DATA
        CMediaLibrary.m_materialSourceTypes = EMaterialSourceFileType.SOURCEFILE_ALL

        g_config = New CConfig(g_InstallDirectory & "\config\config.cfg")

        CSplashScreen.SetStatusText("Reading config file...")
        If Not g_config.ReadConfigFile(sError) Then
            FatalError(sError)
        End If

        CSplashScreen.SetStatusText("Parsing GCF Files...")
        Dim game As New CGame()
        For Each gcfFilename As String In l_gcfFiles
            game.m_gameContentFiles.Add(installDirectory & gcfFilename)
        Next
        ' Parses the same three archives checked above into the media library. A failure is
        ' fatal.
        If CMediaLibrary.FillLibrary(game, Nothing, True, sError) = False Then FatalError(sError)

        ' INITIALIZE GUI
        g_GUIManager = New CGUIManager

        ' CREATE DEVICE
        OnDeviceCreate()

        ' INITIALIZE THE PLAYER OBJECT THE FIRST TIME
        CSplashScreen.SetStatusText("Creating Player...")
        g_player = New CPlayer

        ' Allow the game to start playing sounds
        g_SoundManager.Running = True

        CSplashScreen.SetStatusText("Searching for levels...")
        ' UpdateGameChoice, called at the end of Initialize, clears this list and refills it
        ' with the current game's detail descriptions.
        PopulateLevelListView()

        ' Force mouse to be in the center of the window
        System.Windows.Forms.Cursor.Position = PointToScreen(New Point(CInt(Width / 2), CInt(Height / 2)))

        ' Start up the lobby
        CSplashScreen.SetStatusText("Loading Lobby...")
        ' Must exist before the explicit OnDeviceReset call below, which passes the device to
        ' it when no game is in play.
        m_lobby = New CLobby()

        ' Fake a reset, so we initialize Effects and Materials right after creation
        OnDeviceReset(Nothing, Nothing)

        ' LOAD USER SETTINGS
        g_peanutGalleryEnabled = My.Settings.peanutGallery
        g_SoundManager.EffectsVolume = My.Settings.effectsVolume
        g_SoundManager.MusicVolume = My.Settings.musicVolume

        ' SHOW USER SETTINGS
        TrackBar_EffectsVolume.Value = My.Settings.effectsVolume
        TrackBar_Music.Value = My.Settings.musicVolume
        CheckBox_PeanutGallery.Checked = My.Settings.peanutGallery

        ' ASSIGN CURRENT GAME MODE & RESUME
        ManageGameState()
        UpdateGameChoice()

#End Region

    End Sub

#End Region

#Region "DeviceManagement"

    ' ON DEVICE CREATION
    Private Sub OnDeviceCreate()
        Console.WriteLine("Device CREATED")

        ' CREATE VIEW-DEPENDENT OBJECTS (FONTS, SURFACES, METRICS)
        g_ObjectManager.OnCreateDevice(m_graphicsEngine.Device)
    End Sub

    ' ON DEVICE LOST
    Private Sub OnDeviceLost(ByVal sender As Object, ByVal e As System.EventArgs)
        Console.WriteLine("Device LOST")
        ' GUI
        If Not g_ObjectManager Is Nothing Then
            ' RELEASE MEMORY BACK BUFFER, DEPTHBUFFER, AND TEXTURE OBJECTS DEPENDENT ON VIEW
            ' SHOULD BE CALLED PRIOR TO CALLING RESET METHOD OF GRAPHICS ENGINE
            g_ObjectManager.OnLostDevice()
        End If

        ' The null checks are needed because g_GUIManager is created after the device, so a
        ' lost or destroyed device can come before it exists.
        If Not g_GUIManager Is Nothing Then
            g_GUIManager.OnLostDevice()
        End If
    End Sub

    ' ON DEVICE RESET
    Private Sub OnDeviceReset(ByVal sender As Object, ByVal e As System.EventArgs)

        ' A reset drops the device render state, so the light, sampler filters and material
        ' are set again on every reset.
        Console.WriteLine("Device RESET")

        ' SET DEFAULT LIGHT SETTINGS
        With m_graphicsEngine.Device
            ' SETUP LIGHT DEFAULTS
            .Lights(0).Type = LightType.Directional
            .Lights(0).Direction = New Vector3(-1, 0, 0)
            ' For a directional light Direct3D uses only Direction; this position has no
            ' effect.
            .Lights(0).Position = New Vector3(1000, 0, 0)
            .Lights(0).Diffuse = Drawing.Color.White
            .Lights(0).Enabled = True

            ' SET UP TEXTURE FILTERING DEFAULTS
            .SamplerState(0).MinFilter = TextureFilter.Linear
            .SamplerState(0).MagFilter = TextureFilter.Linear

            ' SETUP MATERIAL PROPERTIES
            Dim defaultMat As New Material
            defaultMat.Diffuse = Drawing.Color.White
            defaultMat.Ambient = Drawing.Color.White
            .Material = defaultMat
        End With


        ' RESET CAMERA
        If Not m_activeGame Is Nothing AndAlso m_gameState = EGameState.InPlay Then
            m_activeGame.OnResetDevice(g_Device)
        Else
            m_lobby.OnResetDevice(g_Device)
        End If

        m_graphicsEngine.Reset()

        ' CREATE VIEW-DEPENDENT OBJECTS AFTER RESIZE (DEFAULT POOL TEXTURES, ETC)
        g_ObjectManager.OnResetDevice(g_Device)

        ' GUI
        If Not g_GUIManager Is Nothing Then
            g_GUIManager.OnResetDevice(g_Device)
        End If

    End Sub

    ' ON DEVICE DESTROY
    Private Sub OnDeviceDestroy(ByVal sender As Object, ByVal e As System.EventArgs)
        ' FREE MEMORY BACK BUFFER, DEPTHBUFFER, AND TEXTURE OBJECTS DEPENDENT ON VIEW SIZE
        ' SHOULD BE CALLED IN MAIN FORM DISPOSED EVENT
        If Not g_ObjectManager Is Nothing Then
            g_ObjectManager.OnDestroyDevice()
        End If

        If Not g_GUIManager Is Nothing Then
            g_GUIManager.OnDestroyDevice()
        End If
    End Sub

#End Region

#Region "Flow Control"

    ' ON FORM ACTIVATION
    Private Sub MainForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        m_activated = True

        ' Re-activation always resumes, even if the player paused with Escape. Resuming during
        ' play hides the menu.
        PauseGame(False, False)
    End Sub

    ' ON FORM DEACTIVATION
    Private Sub MainForm_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        m_activated = False

        ' Losing focus pauses without showing the menu.
        PauseGame(True, False)
    End Sub

    ' ON CLOSING
    Private Sub MainForm_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' CLEANUP GRAPHICS ENGINE
        If Not m_graphicsEngine.Device Is Nothing Then
            ' Disposing the device raises its Disposing event, so OnDeviceDestroy runs here,
            ' before the font and the sound manager are disposed.
            m_graphicsEngine.Device.Dispose()
        End If

        If Not m_ScreenFont Is Nothing Then
            m_ScreenFont.Dispose()
        End If

        If Not g_SoundManager Is Nothing Then
            g_SoundManager.Dispose()
        End If
    End Sub

    ' ATTEMPT TO RESTORE DEVICE IF LOST
    Private Sub RegainLostDevice()
        Dim cooperativeLevel As Integer
        Const D3DERR_DEVICELOST As Integer = -2005530520
        m_graphicsEngine.Device.CheckCooperativeLevel(cooperativeLevel)
        ' D3DERR_DEVICELOST means lost and not yet resettable, so no reset is tried: the
        ' thread sleeps 50 ms and the next Paint tries again.
        If cooperativeLevel = D3DERR_DEVICELOST Then
            Thread.Sleep(50)
        Else
            Try
                ' ATTEMPT DEVICE RESET
                m_graphicsEngine.Reset()

                ' Cleared only when Reset did not throw. A DeviceLostException keeps the flag
                ' set, so the next Paint retries.
                m_bDeviceLost = False

                ' Resume the game, but don't let the user control the character
                PauseGame(False, False)
            Catch DevEx As DeviceLostException
                ' STILL UNABLE TO RESET DEVICE...PAUSE THREAD EXECUTION
                Thread.Sleep(50)
            End Try
        End If
    End Sub

    ' CBC FEH HANDLER
    Private Sub OnFrameRender(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' While minimized nothing is updated or drawn and no further Invalidate is queued. The
        ' loop stops until Windows sends a new Paint.
        If Not Me.WindowState = FormWindowState.Minimized Then
            If m_graphicsEngine.Device Is Nothing Then Return

            ' NOTIFY IF WE'VE LOST THE DEVICE LAST FRAME... IF WE HAVE TRY RESETTING DEVICE
            If m_bDeviceLost = True Then
                RegainLostDevice()
                System.Windows.Forms.Application.DoEvents()
                Me.Invalidate()
            End If

            ' PREVENT RECURSIVE RENDERING CALLS
            If m_inRenderLoop = True Then Return
            ' DoEvents, below and in the lost-device branch, can dispatch another Paint while
            ' this one is running. This flag makes that nested call return without updating or
            ' drawing.
            m_inRenderLoop = True

            ' CALL ON FRAME UPDATE
            If m_pauseGame = False Then OnFrameUpdate()

            ' CALL ON FRAME RENDER
            Try
                Select Case m_gameState
                    Case EGameState.InLobby
                        m_lobby.Render(g_Device)

                    Case EGameState.InLevelLoad
                        g_Device.Clear(ClearFlags.ZBuffer Or ClearFlags.Target, Drawing.Color.Black, 1, 0)
                        g_Device.BeginScene()

                    Case EGameState.InPlay
                        m_activeGame.Render(g_Device)

                End Select

                ' EndScene and Present run for every state, so each branch must leave a scene
                ' begun. The InLevelLoad branch does this itself, after clearing to black with
                ' depth 1 and stencil 0.
                g_Device.EndScene()
                g_Device.Present()
            Catch DevEx As DeviceLostException
                ' IF WE GET THE DEVICE LOST EXCEPTION THEN WE NEED TO SLEEP FOR A BIT
                Thread.Sleep(50)

                ' Only the first lost-device exception pauses, so m_pauseTime keeps the moment
                ' the device was lost. RegainLostDevice resumes once a reset succeeds.
                If m_bDeviceLost = False Then
                    m_bDeviceLost = True
                    PauseGame(True, False)
                End If
            Catch ex As Exception
                ' Any other render exception ends the program through FatalError.
                FatalError("Render code has crashed:" & vbCrLf & ex.Message)
            End Try

            System.Windows.Forms.Application.DoEvents()

            ' RELEASE RENDER RECURSION LOCK
            m_inRenderLoop = False
            ' Each Paint queues the next one here, so painting runs continuously while the
            ' window is not minimized.
            Me.Invalidate()
        End If
    End Sub

    ' CBC FEH FRAME UPDATE
    Private Sub OnFrameUpdate()
        ' VERIFY THAT DEVICE IS VALID AND ENGINE JUST INITIALIZED FIRST TIME
        If Not m_graphicsEngine.Device Is Nothing Then
            If m_graphicsEngine.Device.Disposed = True Then Return

            ' HOOK INTO GAME TIMER
            Dim runningTime As Single = CSng(m_stopWatch.Peek * 0.0001) - m_offsetTime  ' Total elapsed running time
            ' Any code that zeroes g_elapsedTime, as PurgeAndRestart does, makes the next
            ' delta equal the whole clock reading.
            g_deltaTime = runningTime - g_elapsedTime                                    ' Difference between frames for dynamic action
            g_elapsedTime = runningTime                                                  ' Update the current game time

            ' UPDATE OBJECTS
            g_ObjectManager.OnFrameUpdate()

            ' MANAGE GAME STATES
            ManageGameState()

            ' Let the current object process the game's state
            Select Case m_gameState
                Case EGameState.InLobby
                    m_lobby.OnFrameUpdate()

                Case EGameState.InPlay
                    m_activeGame.OnFrameUpdate()

                Case EGameState.InLevelLoad

            End Select
        End If
    End Sub

#End Region

#Region "Player Driven Actions"

    ''' <summary>
    ''' Sound is stopped and temp files deleted first because End terminates the process at
    ''' once. Nothing after a call to ExitGame runs.
    ''' </summary>
    Friend Sub ExitGame()
        If Not g_SoundManager Is Nothing Then
            g_SoundManager.Running = False
        End If

        DeleteTempFiles()

        ' EXIT NOW
        Me.Close()
        End
    End Sub

    Private Sub PauseGame(ByVal pause As Boolean, ByVal showMenu As Boolean)
        ' The m_pauseGame guards make repeated calls with the same value do nothing. A second
        ' pause cannot overwrite m_pauseTime, and a second resume cannot add the gap twice.
        If pause = True And m_pauseGame = False Then
            m_pauseGame = True

            ' Avoid double-clicking on pause
            CBaseGame.m_requestFireWeaponPrimary = False
            CBaseGame.m_requestFireWeaponSecondary = False

            ' Stop the player's movement
            g_player.m_movePlusY = 0
            g_player.m_movePlusZ = 0
            If showMenu Then
                SetControlGroupVisibility(EActiveControlGroup.NewGame)
            Else
                SetControlGroupVisibility(EActiveControlGroup.None)
            End If

            ' Records the clock at the start of the pause. The resume branch adds the gap
            ' since then to m_offsetTime.
            m_pauseTime = CSng(m_stopWatch.Peek * 0.0001)

            ' Pause all playback
            g_SoundManager.PausePlayback = True

        ElseIf pause = False And m_pauseGame = True Then
            m_pauseGame = False
            If m_gameState = EGameState.InLobby Then
                SetControlGroupVisibility(EActiveControlGroup.NewGame)
            Else
                SetControlGroupVisibility(EActiveControlGroup.None)
            End If
            m_offsetTime += CSng(m_stopWatch.Peek * 0.0001) - m_pauseTime

            ' Resume playback
            g_SoundManager.PausePlayback = False
        End If
    End Sub


    Private Sub SaveScreenShot()
        ' Determine the DateTime information
        Dim dateStr As String = System.DateTime.Now.ToString("yyyyMMdd")
        Dim timeStr As String = System.DateTime.Now.TimeOfDay.ToString

        Dim fileName As String = dateStr & "_" & timeStr
        ' Each Remove shifts the later characters left, so these indices strip the two colons
        ' and the dot of the time in turn. Example: "yyyyMMdd_hh:mm:ss.fffffff" becomes
        ' "yyyyMMdd_hhmmssfffffff". Colons are not allowed in Windows file names.
        fileName = fileName.Remove(11, 1)
        fileName = fileName.Remove(13, 1)
        fileName = fileName.Remove(15, 1)

        Dim backBuf As Surface = Nothing
        Try
            ' Store the backbuffer
            backBuf = m_graphicsEngine.Device.GetBackBuffer(0, 0, BackBufferType.Mono)

            ' Save the file
            SurfaceLoader.Save(fileName & ".png", ImageFileFormat.Png, backBuf)
            ' The file name is relative, so the screenshot lands in the current directory that
            ' Initialize set.
            g_Console.AddMessage("Saved screenshot: " + fileName + ".png", EConsoleMessageType.Normal)

        Catch ex As Exception
            g_Console.AddMessage("Error trying to create/save screenshot: " & If(ex.InnerException, ex).Message, EConsoleMessageType.Error)
        Finally
            If Not backBuf Is Nothing Then backBuf.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Counts frames in windows of at least one second of game time and returns the count from
    ''' the last finished window. Example: 58 frames between readings 3.0 and 4.02 returns 58
    ''' until the next window closes. The frame that crosses the boundary counts toward the new
    ''' window.
    ''' </summary>
    Private Function f_FrameRate() As Integer
        If g_elapsedTime - m_frameRateWindowStart >= 1 Then
            ' If we are over a second from the last frame, reset
            m_LastFrameRate = m_framesInWindow
            m_framesInWindow = 0
            m_frameRateWindowStart = g_elapsedTime
            m_maxFrameTime = 0
        ElseIf g_deltaTime > m_maxFrameTime Then
            m_maxFrameTime = g_deltaTime
        End If

        ' Increment the # frames processed
        m_framesInWindow += 1

        Return m_LastFrameRate
    End Function

#End Region

#Region "OnEvent Handlers"

    ' FIXES BUG THAT OCCURS WHEN WINDOW IS DRAGGED AND REELASED WHICH COMPLETELY INTERRUPTS RENDER
    ' LOOP UNTIL YOU CLICK THE MOUSE BACK IN THE WINDOW
    Private Sub MainForm_ResizeBegin(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeBegin
        ' Pausing for the drag stops the game clock, so the time spent dragging does not turn
        ' into one large delta on resume.
        PauseGame(True, False)

        Me.Invalidate()
    End Sub

    ' FIXES NON-UNIFORM UPDATES WHEN MAXIMIZING AND MINIMZING WINDOW BY DROPPING OUT TOTALLY
    ' WHILE RESIZE IS BEING DRAGGED
    Private Sub MainForm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        PauseGame(False, False)

        ' CACHE WINDOWSIZE
        If Not Me.ClientSize = m_windowSize Then
            m_windowSize = Me.ClientSize
            m_graphicsEngine.Reset()
        End If
    End Sub

    ' HANDLES ALL KEY INPUT AND STATE BASED EVENT OPERATIONS
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' IF GAME PAUSED EXIT IMMEDIATELY
        If m_pauseGame = True And Not e.KeyCode = Keys.Escape Then Return


        ' Toggle the console as soon as we do anything else
        If e.KeyCode = Keys.Oemtilde Then
            g_Console.Visible = Not g_Console.Visible

            ' Clear the text box and force the focus onto it
            g_Console.TextBox_Command.Text = ""
            g_Console.TextBox_Command.Focus()

            ' Do not process the tilde key by any other part of the code
            m_KeysPressed.Add(e.KeyCode)
            Return
        End If


        ' Do not accept regular input unless we're playing the game
        If Not m_gameState = EGameState.InPlay Then Return


        ' Auto-repeat raises KeyDown again while a key is held. The list makes each key act
        ' once until OnKeyUp removes it.
        If Not m_KeysPressed.Contains(e.KeyCode) Then
            Dim userInputAllowed As Boolean = CBaseGame.UserInputAllowed

            ' SHIFT KEY MODIFIER AND CONTROL MODIFIER
            Select Case e.KeyCode
                Case Keys.Escape
                    ' IF GAME STATE BEGAN THIS FRAME, BREAK OUT AND TOTALLY CLEAR KEY CACHE
                    If m_gameState = EGameState.InPlay Then
                        m_KeysPressed.Clear()
                        ' Toggles the pause: while running this pauses and shows the menu,
                        ' while paused it resumes. The key list is cleared first so keys held
                        ' at that moment are not left marked as pressed.
                        PauseGame(Not m_pauseGame, Not m_pauseGame)
                    End If

                Case Keys.F12
                    SaveScreenShot()

                Case Else
                    If Not m_activeGame Is Nothing Then
                        m_activeGame.OnKeyDown(e)
                    End If

            End Select

            ' FINALLY ADD KEY DOWN MESSAGE SO WE DON'T PROCESS DOUBLE KEY EVENT
            m_KeysPressed.Add(e.KeyCode)
        End If
    End Sub

    ' HANDLES KEY UP PROCESSING
    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        If Not m_gameState = EGameState.InPlay Then Return

        If Me.m_KeysPressed.Contains(e.KeyCode) Then
            m_KeysPressed.Remove(e.KeyCode)
        End If

        ' NOTIFY THE OBJECT OF KEY UP
        If Not m_activeGame Is Nothing Then
            m_activeGame.OnKeyUp(e)
        End If

        ' PREVENT BUBBLING OF KEY INPUT.
        e.Handled = True
    End Sub

    Private Sub MainForm_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If m_pauseGame = True Then Return

        If Not m_activeGame Is Nothing Then
            ' Unlike the button handlers, movement is forwarded whenever a game object exists,
            ' whatever the state.
            m_activeGame.MouseMove(sender, e)
        End If
    End Sub

    Private Sub MainForm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If Not m_gameState = EGameState.InPlay Then Return
        If m_pauseGame = True Then Return

        If Not m_activeGame Is Nothing Then
            m_activeGame.MouseDown(sender, e)
        End If
    End Sub

    Private Sub MainForm_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        If Not m_gameState = EGameState.InPlay Then Return
        If m_pauseGame = True Then Return

        If Not m_activeGame Is Nothing Then
            m_activeGame.MouseUp(sender, e)
        End If
    End Sub

    Private Sub MainForm_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseWheel
        If Not m_gameState = EGameState.InPlay Then Return

        If Not m_activeGame Is Nothing Then
            m_activeGame.MouseWheel(sender, e)
        End If
    End Sub

#End Region

#Region "Error Handling"

    Friend Sub ProcessCommand(ByVal command As String)
        ' Nothing or empty input is ignored without a message, and so is anything longer than
        ' 128 characters.
        If command Is Nothing Then Return
        If command = "" Then Return

        ' Be extremely selective
        If command.Length > 128 Then Exit Sub

        ' Since the name must come first, we only need to check the first phrase
        Dim tokens() As String = command.Split()
        ' Split() with no arguments splits on whitespace, so a leading space makes the first
        ' token empty and it ends up as an unknown command. Only the name is lowercased;
        ' arguments are compared as typed.
        Dim token As String = tokens(0).ToLower

        ' Now handle any name-matched commands to their individual cases
        Select Case token
            Case "quit", "exit"
                ExitGame()

            Case "win"
                CBaseGame.SetInterrupt(ELevelInterrupt.PlayerSucceeded)

            Case "lose"
                CBaseGame.SetInterrupt(ELevelInterrupt.PlayerFailed)

            Case "die"
                ' player death will automatically cause a set failure
                g_player.Destroyed(Nothing, EDamageType.DAMAGE_LASER)

            Case "reset"
                ' force the reset and do not wait for the device to go into reset state
                m_graphicsEngine.ForceReset()

            Case "restart"
                ' Force the level to reinitialize, but not scan the factory and create all new objects
                m_idealGameState = EGameState.InLevelLoad

            Case "reloadconfig"
                ' If we're live, pause game...otherwise just reload config file
                PauseGame(True, False)

                g_config.ReloadConfig()

                ' Resume game
                PauseGame(False, False)

            Case "spawn"
                If tokens.Length < 2 Then Exit Sub


                ' The object appears 384 units above the player on the Y axis. A missing name
                ' argument is ignored.
                g_ObjectManager.SpawnObject(tokens(1), g_player.m_Position + New Vector3(0, 384, 0))

            Case "b"
                g_player.m_recentAction = EPlayerRecentAction.Bad

            Case "vb"
                g_player.m_recentAction = EPlayerRecentAction.VeryBad

            Case "g"
                g_player.m_recentAction = EPlayerRecentAction.Good

            Case "vg"
                g_player.m_recentAction = EPlayerRecentAction.VeryGood

            Case "g_debugai"
                ' Exactly one argument is required. "1" turns AI debugging on, and any other
                ' value turns it off.
                If tokens.Length <> 2 Then Exit Sub

                If tokens(1) = "1" Then
                    g_debugAI = True
                Else
                    g_debugAI = False
                End If

            Case Else
                g_Console.AddMessage("Unknown command: " & command, EConsoleMessageType.Error)
        End Select

    End Sub

    ''' <summary>
    ''' Never returns. ExitGame ends the process with End, so every FatalError call in
    ''' Initialize stops startup right there, and the code after it never runs with a missing
    ''' value.
    ''' </summary>
    Private Sub FatalError(ByVal msg As String)
        If CSplashScreen.Visible Then
            CSplashScreen.PauseProgressBar(True)
            CType(My.Application.SplashScreen, CSplashScreen).RemoveTopLevel()
        End If
        ' Show the error message
        MessageBox.Show(msg, "Crates and Barrels", MessageBoxButtons.OK, MessageBoxIcon.Error)

        ExitGame()
    End Sub

#End Region

#Region "State Management"

    Private Sub PurgeAndRestart()
        ' STOP EVERYTHING
        g_nextRandomDialogueTime = 4.0
        g_SoundManager.StopAllSounds()
        g_elapsedTime = 0.0

        ' RELEASE ALL EXTRA MEMORY GENERATED BY LAST RUN
        If Not g_world Is Nothing Then g_world.Dispose()
        g_GUIManager.Dispose()
        If Not m_activeGame Is Nothing Then
            m_activeGame.Dispose()
            ' Cleared after disposal so CameraPosition, ViewMatrix and the input handlers fall
            ' back to the lobby or skip the game.
            m_activeGame = Nothing
        End If
        g_ObjectManager.PurgeAllObjects()
        m_KeysPressed.Clear()

        ' RESET GUI STUFF
        Button_Play.BackgroundImage = My.Resources.gman_neutral
        Button_Play.ForeColor = Drawing.Color.White
        Button_Play.FlatAppearance.BorderColor = Drawing.Color.Olive
    End Sub

#End Region

#Region "IO / Miscellaneous"

    ' Clear out all of the temporary files we created during this session
    Private Sub DeleteTempFiles()
        Dim file As String
        Try
            ' Only .mp3 files in the cache tree whose names start with TEMPCANDB are deleted.
            ' Any error, such as a missing cache folder, ends the sweep silently and leaves
            ' the remaining files.
            For Each file In My.Computer.FileSystem.GetFiles(g_InstallDirectory & "\cache\", FileIO.SearchOption.SearchAllSubDirectories, "*.mp3")
                Dim info As New System.IO.FileInfo(file)
                If info.Name.StartsWith("TEMPCANDB") Then
                    My.Computer.FileSystem.DeleteFile(file)
                End If
            Next

        Catch ex As Exception
            ' Disregard any errors, simply move ahead if an error doesn't appear
        End Try
    End Sub

#End Region

#Region "GUI - Control Group 1 --- Lobby Game Selector"

    Private Sub Button_NewGame_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_NewGame.Click
        g_SoundManager.PlayMenuSound("snd_hud_mouseclick", 10)

        g_lobbyDestroySomething = True
        SetControlGroupVisibility(EActiveControlGroup.NewGame)
    End Sub

    Private Sub Button_ExitGame_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_ExitGame.Click
        g_SoundManager.PlayMenuSound("snd_hud_mouseclick", 10)

        g_lobbyDestroySomething = True
        SetControlGroupVisibility(EActiveControlGroup.ExitGame)
    End Sub

    Private Sub Button_ExitYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_ExitYes.Click
        ' Decide what to do
        If Not Label_Exit.Tag.ToString = "yes" Then
            g_BaseForm.m_idealGameState = EGameState.InLobby
            PauseGame(False, False)
        Else
            ExitGame()
        End If
    End Sub

    Private Sub Button_Previous_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Previous.Click

        g_SoundManager.PlayMenuSound("snd_hud_mouseclick", 10)

        g_lobbyDestroySomething = True

        ' Step one game backwards
        CBaseGame.IncrementIndex(-1)

        ' Update corresponding GUI with new information
        UpdateGameChoice()
    End Sub

    Private Sub Button_Next_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Next.Click
        g_SoundManager.PlayMenuSound("snd_hud_mouseclick", 10)

        g_lobbyDestroySomething = True

        ' Step one game forwards
        CBaseGame.IncrementIndex(1)

        ' Update corresponding GUI with new information
        UpdateGameChoice()

    End Sub

    Private Sub Button_Play_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Play.Click
        ' verify that a level has been chosen for the selected game option
        If ListView_Levels.Visible = True AndAlso ListView_Levels.SelectedItems.Count = 0 Then
            g_SoundManager.PlayMenuSound("snd_hud_deny", 10)
            Return
        End If

        g_SoundManager.PlayMenuSound("snd_hud_mouseclick", 10)

        ' The row index selects into the current game's m_details. This matches because
        ' UpdateGameChoice fills the rows in that order.
        LaunchLevel(Me.ListView_Levels.SelectedIndices(0))
    End Sub

    Private Sub Button_Audio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Audio.Click
        g_SoundManager.PlayMenuSound("snd_hud_mouseclick", 10)

        g_lobbyDestroySomething = True
        SetControlGroupVisibility(EActiveControlGroup.AudioOptions)
    End Sub

    Private Sub Button_Lobby_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Lobby.Click
        g_SoundManager.PlayMenuSound("snd_hud_mouseclick", 10)

        g_lobbyDestroySomething = True
        SetControlGroupVisibility(EActiveControlGroup.ReturnToLobby)
    End Sub

    Private Sub Button_About_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_About.Click
        g_SoundManager.PlayMenuSound("snd_hud_mouseclick", 10)

        ' Credits are loaded on the first click only. After a failure the placeholder text is
        ' not empty, so loading is not retried.
        If m_aboutBox.RichTextBox1.Text = "" Then
            Try
                m_aboutBox.RichTextBox1.LoadFile(g_InstallDirectory + "\config\credits.rtf", RichTextBoxStreamType.RichText)
            Catch ex As Exception
                g_Console.AddMessage("Missing or corrupt credits.rtf file", EConsoleMessageType.Error)
                m_aboutBox.RichTextBox1.Text = "Missing or corrupt credits.rtf file."
            End Try
        End If
        m_aboutBox.ShowDialog()
    End Sub

    Private Sub Button_Instructions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_Instructions.Click
        g_SoundManager.PlayMenuSound("snd_hud_mouseclick", 10)

        g_lobbyDestroySomething = True
        m_instructions.ShowDialog()
    End Sub

#End Region

#Region "GUI - Control Group 2 --- Game Level Selector"

    ''' <summary>
    ''' index must be a row of the list as UpdateGameChoice filled it. The level starts through
    ''' the state handling on the next unpaused frame.
    ''' </summary>
    Private Sub LaunchLevel(ByVal index As Integer)
        ' Set the new level to be started
        m_chosenGameDetails = CBaseGame.m_games(CBaseGame.m_currentGameNameIndex).m_details(index)

        ' Start the game
        m_idealGameState = EGameState.InLevelLoad
    End Sub

#Region "GUI - Level LoadSelector--------------"


    Friend Sub PopulateLevelListView()
        ' First, empty the current contents of the Listview component
        ListView_Levels.Items.Clear()

        ' Now begin / continuing building the list, which won't appear until the EndUpdate() message is sent
        ListView_Levels.BeginUpdate()

        Dim levelsDirectory As String = g_InstallDirectory + "\levels\"

        For Each file As String In My.Computer.FileSystem.GetFiles(levelsDirectory)
            Dim info As New System.IO.FileInfo(file)

            ' The extension check is case-sensitive, so ".VMF" files are skipped. Example:
            ' "arena.vmf" is listed as "arena".
            If info.Extension = ".vmf" Then
                Me.ListView_Levels.Items.Add(info.Name.Replace(info.Extension, ""))
            End If
        Next

        ' Once finished, end the update and force the component's redraw
        ListView_Levels.EndUpdate()
    End Sub

#End Region

#End Region

#Region "GUI - General"

    Private Sub BigButton_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_Audio.MouseEnter, Button_NewGame.MouseEnter, Button_Instructions.MouseEnter, Button_Lobby.MouseEnter, Button_ExitGame.MouseEnter, Button_About.MouseEnter
        g_SoundManager.PlayMenuSound("snd_hud_mouseover_bigbutton" & My.Globals.Random(1, 4), 10)

        CType(sender, Button).BackgroundImage = My.Resources.button_crate_light
        CType(sender, Button).ForeColor = Color.Black

    End Sub
    Private Sub BigButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_Audio.MouseLeave, Button_NewGame.MouseLeave, Button_Instructions.MouseLeave, Button_Lobby.MouseLeave, Button_ExitGame.MouseLeave, Button_About.MouseLeave
        CType(sender, Button).BackgroundImage = My.Resources.button_crate_dark
        CType(sender, Button).ForeColor = Color.Goldenrod
    End Sub

    Private Sub SmallButton_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_ExitYes.MouseEnter, Button_Previous.MouseEnter, Button_Next.MouseEnter
        g_SoundManager.PlayMenuSound("snd_barrel_impact" & My.Globals.Random(1, 4), 10)

        CType(sender, Button).BackgroundImage = My.Resources.button_barrel_light
        CType(sender, Button).ForeColor = Color.Black
    End Sub
    Private Sub SmallButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_ExitYes.MouseLeave, Button_Previous.MouseLeave, Button_Next.MouseLeave
        CType(sender, Button).BackgroundImage = My.Resources.button_barrel_dark
        CType(sender, Button).ForeColor = Color.GreenYellow
    End Sub

    Private Sub StartButton_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_Play.MouseEnter
        ' Play the snd_gman_ouch sound
        g_SoundManager.PlayMenuSound("snd_gman_ouch1", 10)

        ' Change graphics
        CType(sender, Button).BackgroundImage = My.Resources.gman_expression
        CType(sender, Button).ForeColor = Color.Green
        CType(sender, Button).FlatAppearance.BorderColor = Color.Green
    End Sub
    Private Sub StartButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_Play.MouseLeave
        CType(sender, Button).BackgroundImage = My.Resources.gman_neutral
        CType(sender, Button).ForeColor = Color.White
        CType(sender, Button).FlatAppearance.BorderColor = Color.Olive
    End Sub

#End Region

#Region "Handling List View selections and audio options"

    Private Sub ListView_Levels_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView_Levels.DoubleClick
        ' verify that a level has been chosen for the selected game option
        If ListView_Levels.SelectedItems.Count = 0 Then
            g_SoundManager.PlayMenuSound("snd_hud_deny", 10)
            Return
        End If

        g_SoundManager.PlayMenuSound("snd_hud_mouseclick", 10)

        LaunchLevel(Me.ListView_Levels.SelectedIndices(0))
    End Sub

    Private Sub TrackBar_EffectsVolume_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrackBar_EffectsVolume.ValueChanged
        ' If we are done initializing the class, let's hook the silder up to a live variable and save it
        If Not g_SoundManager Is Nothing Then
            ' g_SoundManager is Nothing while the designer sets the initial slider value, so
            ' then the saved setting is left as it is. This slider keeps the default range 0
            ' to 10.
            ' Change the setting in My.Settings
            My.Settings.effectsVolume = TrackBar_EffectsVolume.Value
            g_SoundManager.EffectsVolume = TrackBar_EffectsVolume.Value
            My.Settings.Save()
        End If
    End Sub

    Private Sub TrackBar_Music_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar_Music.ValueChanged
        ' Change the setting in My.Settings
        My.Settings.musicVolume = TrackBar_Music.Value

        ' If we are done initializing the class, let's hook the silder up to a live variable and save it
        If Not g_SoundManager Is Nothing Then
            ' The designer sets this slider's range to 0 to 255, and the value goes to the
            ' sound manager as it stands.
            g_SoundManager.MusicVolume = TrackBar_Music.Value
            My.Settings.Save()
        End If

    End Sub

    Private Sub CheckBox_PeanutGallery_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox_PeanutGallery.CheckedChanged
        ' The designer's initial check comes before the sound manager exists and must not
        ' overwrite the saved setting.
        If g_SoundManager Is Nothing Then Return

        ' Make change internally
        My.Settings.peanutGallery = CheckBox_PeanutGallery.Checked
        g_peanutGalleryEnabled = CheckBox_PeanutGallery.Checked

        ' Save the user's changes
        My.Settings.Save()
    End Sub

#End Region

    Private Sub SetControlGroupVisibility(ByVal group As EActiveControlGroup)
        Dim notInPlay As Boolean = True
        ' Example for NewGame: in the lobby the title, game
        ' picker, About, Audio and Exit buttons show. During play only Return to Lobby, Audio,
        ' Instructions and Exit show.
        If m_gameState = EGameState.InPlay Then notInPlay = False

        ' About and Instructions have no case here, so passing them changes nothing.
        Select Case group
            Case EActiveControlGroup.None
                ' Loading Screen components disabled
                Label_Title.Visible = False

                ' Game Selection components are all disabled
                Button_Lobby.Visible = False
                Label_GameOptions.Visible = False
                ListView_Levels.Visible = False
                Button_Play.Visible = False
                Button_NewGame.Visible = False
                Button_Previous.Visible = False
                Button_Next.Visible = False
                PictureBox_screenshot.Visible = False
                Label_GameName.Visible = False
                Label_GameDescription.Visible = False

                ' Sound Options components are all disabled
                Button_Audio.Visible = False
                TrackBar_EffectsVolume.Visible = False
                TrackBar_Music.Visible = False
                Label_Music.Visible = False
                Label_Volume.Visible = False
                CheckBox_PeanutGallery.Visible = False

                ' About Options components are all disabled
                Button_Instructions.Visible = False
                Button_About.Visible = False

                ' Exit Confirmation components are all disabled
                Panel_ConfirmationControls.Visible = False
                Button_ExitGame.Visible = False

                ' Downloading Options are all disabled
                ProgressBar_Loading.Visible = False

            Case EActiveControlGroup.NewGame
                ' Loading Screen components
                Label_Title.Visible = notInPlay

                ' Game Selection components
                Button_Lobby.Visible = Not notInPlay
                Label_GameOptions.Visible = notInPlay
                ListView_Levels.Visible = notInPlay
                Button_Play.Visible = notInPlay
                Button_NewGame.Visible = notInPlay
                Button_Previous.Visible = notInPlay
                Button_Next.Visible = notInPlay
                PictureBox_screenshot.Visible = notInPlay
                Label_GameName.Visible = notInPlay
                Label_GameDescription.Visible = notInPlay

                ' Sound Options components are all disabled
                Button_Audio.Visible = True
                TrackBar_EffectsVolume.Visible = False
                TrackBar_Music.Visible = False
                Label_Music.Visible = False
                Label_Volume.Visible = False
                CheckBox_PeanutGallery.Visible = False

                ' About Options components
                Button_Instructions.Visible = Not notInPlay
                Button_About.Visible = notInPlay

                ' Exit Confirmation components are all disabled
                Panel_ConfirmationControls.Visible = False
                Button_ExitGame.Visible = True

                ' Downloading Options are all disabled
                ProgressBar_Loading.Visible = False

            Case EActiveControlGroup.AudioOptions
                ' Loading Screen components
                Label_Title.Visible = notInPlay

                ' Game Selection components are all disabled
                Button_Lobby.Visible = Not notInPlay
                Label_GameOptions.Visible = False
                ListView_Levels.Visible = False
                Button_Play.Visible = False
                Button_NewGame.Visible = notInPlay
                Button_Previous.Visible = False
                Button_Next.Visible = False
                PictureBox_screenshot.Visible = False
                Label_GameName.Visible = False
                Label_GameDescription.Visible = False

                ' Sound Options components are all enabled
                Button_Audio.Visible = True
                TrackBar_EffectsVolume.Visible = True
                TrackBar_Music.Visible = True
                Label_Music.Visible = True
                Label_Volume.Visible = True
                CheckBox_PeanutGallery.Visible = True

                ' About Options components
                Button_Instructions.Visible = Not notInPlay
                Button_About.Visible = notInPlay

                ' Exit Confirmation components are all disabled
                Panel_ConfirmationControls.Visible = False
                Button_ExitGame.Visible = True

                ' Downloading Options are all disabled
                ProgressBar_Loading.Visible = False

            Case EActiveControlGroup.ExitGame, EActiveControlGroup.ReturnToLobby
                ' Loading Screen components
                If group = EActiveControlGroup.ExitGame Then
                    Label_Exit.Text = "Are you sure you want to exit?"
                    ' Button_ExitYes reads this Tag to choose between exiting and returning to
                    ' the lobby.
                    Label_Exit.Tag = "yes"
                    Label_Title.Visible = notInPlay

                Else
                    Label_Exit.Text = "Are you sure you want to return to the lobby?"
                    Label_Exit.Tag = "no"
                    Label_Title.Visible = False
                End If

                ' Game Selection components are all disabled
                Button_Lobby.Visible = Not notInPlay
                Label_GameOptions.Visible = False
                ListView_Levels.Visible = False
                Button_Play.Visible = False
                Button_NewGame.Visible = notInPlay
                Button_Previous.Visible = False
                Button_Next.Visible = False
                PictureBox_screenshot.Visible = False
                Label_GameName.Visible = False
                Label_GameDescription.Visible = False

                ' Sound Options components are all disabled
                Button_Audio.Visible = True
                TrackBar_EffectsVolume.Visible = False
                TrackBar_Music.Visible = False
                Label_Music.Visible = False
                Label_Volume.Visible = False
                CheckBox_PeanutGallery.Visible = False

                ' About Options components
                Button_Instructions.Visible = Not notInPlay
                Button_About.Visible = notInPlay

                ' Exit Confirmation components are all enabled
                Panel_ConfirmationControls.Visible = True
                Button_ExitGame.Visible = True

                ' Downloading Options are all disabled
                ProgressBar_Loading.Visible = False

            Case EActiveControlGroup.Loading
                ' Loading Screen components disabled
                Label_Title.Visible = False

                ' Game Selection components are all disabled
                Button_Lobby.Visible = False
                Label_GameOptions.Visible = False
                ListView_Levels.Visible = False
                Button_Play.Visible = False
                Button_NewGame.Visible = False
                Button_Previous.Visible = False
                Button_Next.Visible = False
                PictureBox_screenshot.Visible = False
                Label_GameName.Visible = False
                Label_GameDescription.Visible = False

                ' Sound Options components are all disabled
                Button_Audio.Visible = False
                TrackBar_EffectsVolume.Visible = False
                TrackBar_Music.Visible = False
                Label_Music.Visible = False
                Label_Volume.Visible = False
                CheckBox_PeanutGallery.Visible = False

                ' About Options components are all disabled
                Button_Instructions.Visible = False
                Button_About.Visible = False

                ' Exit Confirmation components are all disabled
                Panel_ConfirmationControls.Visible = False
                Button_ExitGame.Visible = False

                ' Downloading Options are enabled
                ProgressBar_Loading.Visible = True
        End Select
    End Sub

    Private Sub UpdateGameChoice()
        ' Update the high-level information
        Label_GameName.Text = CBaseGame.m_games(CBaseGame.m_currentGameNameIndex).m_title
        Label_GameDescription.Text = CBaseGame.m_games(CBaseGame.m_currentGameNameIndex).m_description

        ' Update the available list of objectives
        With ListView_Levels
            .BeginUpdate()
            .Items.Clear()

            For i As Integer = 0 To CBaseGame.m_games(CBaseGame.m_currentGameNameIndex).m_details.Count - 1
                .Items.Add(CBaseGame.m_games(CBaseGame.m_currentGameNameIndex).m_details(i).m_desc)
            Next
            .EndUpdate()
        End With

        ' Attempt to add the game's image; the previous game's is released first.
        Dim fileName As String
        If PictureBox_screenshot.Image IsNot Nothing Then PictureBox_screenshot.Image.Dispose()
        PictureBox_screenshot.Image = Nothing
        Try
            ' Built with Path.Combine because Image.FromFile does not map backslashes outside Windows.
            fileName = Path.Combine(g_InstallDirectory, "config", CBaseGame.m_games(CBaseGame.m_currentGameNameIndex).m_imageName)
            ' Image.FromFile keeps the file open while the image is in use. A missing or
            ' unreadable image falls back to a gray fill and is not reported.
            PictureBox_screenshot.Image = System.Drawing.Image.FromFile(fileName)
        Catch ex As Exception
            With PictureBox_screenshot.CreateGraphics()
                .Clear(Color.DarkGray)
                .Dispose()
            End With
        End Try
    End Sub

    ' Describes the control grouping various heads-up-display elements
    Private Enum EActiveControlGroup
        None = 0
        NewGame = 1
        AudioOptions = 2
        About = 3
        ExitGame = 4
        Loading = 5
        ReturnToLobby = 6
        Instructions = 7
    End Enum

End Class
