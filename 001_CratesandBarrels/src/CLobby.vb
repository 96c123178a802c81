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
    Private m_break1 As Single
    Private m_break2 As Single
    Private m_themeTrack As Integer
    Private m_currentTrackIndex As Integer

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

        g_ObjectManager.AddObject(Me.m_obj1)
        g_ObjectManager.AddObject(Me.m_obj2)

        g_world = New CWorld()
        If g_world.LoadMap(Me.m_fullLevelPath, sError) = False Then Return False

        g_ObjectManager.AddObject(New CPeanutGallery())

        ' g_saidWelcome is global, so returning to the lobby does not replay the greeting. The
        ' line is scheduled one second after startup.
        If g_saidWelcome = False Then
            g_saidWelcome = True
            Dim dialog As CScriptedDialog = New CScriptedDialog()
            Dim t As Single = g_elapsedTime
            dialog.m_scripts.Add(New CScriptedDialog.Script(t + 1, "snd_vox_welcome"))
            g_ObjectManager.AddObject(dialog)
        End If

        m_themeTrack = 1

    End Function

    Public Overrides Sub SoundFinished(ByVal index As Integer)

    End Sub
End Class
