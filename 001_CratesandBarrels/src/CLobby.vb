Option Strict On
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

''' <summary>
''' Lobby scene with a perspective camera, random breakable props and a welcome line that plays once
''' per run.
''' </summary>
Friend Class CLobby
    Inherits CBaseGame

    Private m_obj1 As CInteractingObject
    Private m_obj2 As CInteractingObject
    Private m_obj1BreakTime As Single
    Private m_obj2BreakTime As Single
    Private m_themeTrack As Integer
    Private m_currentTrackIndex As Integer

    ''' <summary>
    ''' Seconds between a prop breaking and a new one taking its place.
    ''' </summary>
    Private Const C_REPLACEDELAY As Single = 2.0F

    ''' <summary>
    ''' The camera stands 400 units along +X from the props, which stand to the right of the menu.
    ''' </summary>
    Friend Sub New()
        m_fullLevelPath = g_InstallDirectory & "\levels\lobby.vmf"
        m_cameraPosition = New Vector3(400, 0, 64)
    End Sub

    Friend Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' Rebuilt on every device reset so the aspect ratio follows the window. An 800x600 client
        ' area gives 1.333.
        m_mainViewProjection = _
        Matrix.PerspectiveFovRH(CSng(Math.PI / 4), _
                                CSng(g_BaseForm.ClientSize.Width / g_BaseForm.ClientSize.Height), 1.0F, 10000.0F) 'Switch to a perspective transform
        device.Transform.Projection = m_mainViewProjection

    End Sub

    Friend Overrides Sub Render(ByVal dev As Microsoft.DirectX.Direct3D.Device)


        dev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, System.Drawing.Color.Black, 1.0F, 0)
        dev.BeginScene()

        dev.Transform.Projection = m_mainViewProjection
        dev.Transform.View = m_ViewMatrix

        dev.Transform.World = Matrix.Identity
        dev.RenderState.SourceBlend = Microsoft.DirectX.Direct3D.Blend.SourceAlpha
        dev.RenderState.DestinationBlend = Microsoft.DirectX.Direct3D.Blend.InvSourceAlpha
        dev.RenderState.AmbientColor = System.Drawing.Color.DarkGray.ToArgb

        dev.RenderState.Lighting = True
        g_world.Render(dev)

 

        dev.RenderState.Lighting = True
        g_ObjectManager.RenderObjects(dev)

    End Sub

    Private Function GetNewObj() As CInteractingObject
        ' Eight prop kinds. Case Else supplies the toilet for 8 and for any value outside 1 to 7.
        Select Case Random(1, 8)
            Case 1
                Return New CCrate(CCrate.ECrateType.basic)
            Case 2
                Return New CCrate(CCrate.ECrateType.damaged)
            Case 3
                Return New CCrate(CCrate.ECrateType.damagedMax)
            Case 4
                Return New CBarrel(CBarrel.EBarrelType.Plain)
            Case 5
                Return New CWatermelon()
            Case 6
                Return New CItemCrate()
            Case 7
                Return New CBreenBust()
            Case Else
                Return New CToilet()
        End Select
    End Function

    Friend Overrides Function Startup(ByRef sError As String) As Boolean

        ' The camera looks along -X from its own position, with +Z as up.
        Me.m_ViewMatrix = Matrix.LookAtRH(Me.m_cameraPosition, New Vector3(-1, Me.m_cameraPosition.Y, Me.m_cameraPosition.Z), New Vector3(0, 0, 1))
        BuildCameraFrustum(m_ViewMatrix, m_mainViewProjection)

        ' New props on every visit, since the purge before it removed the old ones.
        Me.m_obj1 = GetNewObjAt(80)
        Me.m_obj2 = GetNewObjAt(170)
        g_ObjectManager.AddObject(Me.m_obj1)
        g_ObjectManager.AddObject(Me.m_obj2)

        g_world = New CWorld()
        If g_world.LoadMap(Me.m_fullLevelPath, sError) = False Then Return False

        g_ObjectManager.AddObject(New CPeanutGallery(False))

        ' g_saidWelcome is global, so returning to the lobby does not replay the greeting. The
        ' line is scheduled one second after startup.
        If g_saidWelcome = False Then
            g_saidWelcome = True
            Dim dialog As CScriptedDialog = New CScriptedDialog()
            dialog.m_scripts.Add(New CScriptedDialog.Script(g_elapsedTime + 1, "snd_vox_welcome"))
            g_ObjectManager.AddObject(dialog)
        End If

        m_themeTrack = 1
        m_currentTrackIndex = 0

        Return True
    End Function

    ''' <summary>
    ''' A new random prop standing on the floor at (0, y), not yet added to the object manager.
    ''' </summary>
    Private Function GetNewObjAt(ByVal y As Single) As CInteractingObject
        Dim obj As CInteractingObject = GetNewObj()
        obj.m_Position = New Vector3(0, y, -obj.m_bbMin.Z)
        Return obj
    End Function

    ''' <summary>
    ''' Starts the theme once per visit (PurgeAndRestart stops it), breaks a prop on each menu click
    ''' (the first while it is whole, else the second) and puts a new random prop in a broken one's
    ''' place C_REPLACEDELAY seconds after it broke.
    ''' </summary>
    Friend Overrides Sub OnFrameUpdate()
        If m_currentTrackIndex <> m_themeTrack Then
            m_currentTrackIndex = m_themeTrack
            g_SoundManager.PlayMP3("snd_lobby_theme" & m_themeTrack)
        End If

        If g_lobbyDestroySomething Then
            g_lobbyDestroySomething = False
            If Not m_obj1.m_BRemoveMe Then
                m_obj1.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                m_obj1BreakTime = g_elapsedTime
            ElseIf Not m_obj2.m_BRemoveMe Then
                m_obj2.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                m_obj2BreakTime = g_elapsedTime
            End If
        End If

        If m_obj1.m_BRemoveMe AndAlso g_elapsedTime > m_obj1BreakTime + C_REPLACEDELAY Then
            m_obj1 = GetNewObjAt(m_obj1.m_Position.Y)
            g_ObjectManager.AddObject(m_obj1)
        End If
        If m_obj2.m_BRemoveMe AndAlso g_elapsedTime > m_obj2BreakTime + C_REPLACEDELAY Then
            m_obj2 = GetNewObjAt(m_obj2.m_Position.Y)
            g_ObjectManager.AddObject(m_obj2)
        End If
    End Sub

    Public Overrides Sub SoundFinished(ByVal index As Integer)

    End Sub
End Class
