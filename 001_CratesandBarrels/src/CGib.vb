' Draws a model fragment that moves and spins each frame, fades out through texture-stage alpha
' after a set time, and flags itself for removal once a later time passes. OnFrameUpdate moves and
' turns it, Render culls it, sets up the fade, draws it and then restores the material and stage
' states, and Think sets the removal flag; all three read the shared clock g_elapsedTime.
Imports Microsoft.DirectX

Partial Public Class CGib
    Inherits CMovingObject

    Private m_model As MFCore.CModel

    ''' <summary>
    ''' These three times are compared against g_elapsedTime: fading starts after m_startFadeTime,
    ''' reaches zero m_fadeDuration seconds later, and removal follows once m_removeTime has passed.
    ''' </summary>
    Private m_startFadeTime As Single   'When to start fading the tracer
    Private m_fadeDuration As Single    'How long the tracer is to fade
    Private m_removeTime As Single      'When to remove the tracer from the global list

    Private m_lastUpdateTime As Single
    Private m_material As Direct3D.Material

    ''' <summary>
    ''' Short overload that passes white as the colour argument.
    ''' </summary>
    Public Sub New(ByVal model As MFCore.CModel, ByVal pos As Vector3, ByVal vel As Vector3, ByVal rotAxis As Vector3, ByVal rotSpeed As Single)

        Me.New(model, pos, vel, rotAxis, rotSpeed, Color.White)

    End Sub

    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)

    End Sub

    Public Overrides Sub OnDestroyDevice()

    End Sub

    Public Overrides Sub OnLostDevice()

    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub

    ''' <summary>
    ''' Off-screen gibs return before any device state is touched, so there is nothing to restore
    ''' for them.
    ''' </summary>
    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)

        'Cull
        If IsInFrustum(m_Position, m_radius) = False Then
            Exit Sub
        End If

        ' once the fade time has passed, fade the gib out through the texture constant's alpha
        If g_elapsedTime > m_startFadeTime Then
            ' Alpha falls in a straight line from 255 at m_startFadeTime to 0 after
            ' m_fadeDuration; with a 2 second duration, 1 second in gives 255 - Int(127.5) = 128.
            ' A zero duration makes the division infinite, and CInt then throws.
            Dim alpha As Integer = CInt(255 - Int((g_elapsedTime - m_startFadeTime) / m_fadeDuration * 255))
            ' Past the end of the fade the value goes negative, and Color.FromArgb does not accept
            ' values below 0, so it is clamped.
            If alpha < 0 Then
                alpha = 0
            End If

            ' TEXTURE RENDER STATES - fading alpha
            device.SetTextureStageState(0, Direct3D.TextureStageStates.ColorOperation, Direct3D.TextureOperation.Modulate)
            device.SetTextureStageState(0, Direct3D.TextureStageStates.ColorArgument1, Direct3D.TextureArgument.TextureColor)
            device.SetTextureStageState(0, Direct3D.TextureStageStates.ColorArgument2, Direct3D.TextureArgument.Diffuse)
            device.SetTextureStageState(0, Direct3D.TextureStageStates.AlphaOperation, Direct3D.TextureOperation.Modulate)
            device.SetTextureStageState(0, Direct3D.TextureStageStates.AlphaArgument1, Direct3D.TextureArgument.TextureColor)
            ' The constant carries the fade alpha, and stage 0 multiplies it with the texture
            ' alpha while colour stays texture times diffuse; turning stage 1 off keeps later
            ' stages from changing the result.
            device.SetTextureStageState(0, Direct3D.TextureStageStates.Constant, Color.FromArgb(alpha, 255, 255, 255).ToArgb())
            device.SetTextureStageState(0, Direct3D.TextureStageStates.AlphaArgument2, Direct3D.TextureArgument.Constant)
            device.SetTextureStageState(1, Direct3D.TextureStageStates.ColorOperation, Direct3D.TextureOperation.Disable)
            device.SetTextureStageState(1, Direct3D.TextureStageStates.AlphaOperation, Direct3D.TextureOperation.Disable)

        End If

        ' Scaling comes first, then the model rotation and the heading, and translation comes
        ' last, so the fragment turns about its own origin before it is placed at m_Position.
        device.Transform.World = ScalingMatrix * ModelRotationMatrix * Matrix.RotationQuaternion(m_HeadingQuaternion) * Matrix.Translation(m_Position)
        ' Blending is enabled for every gib, whether or not it is fading yet, so the modulated
        ' alpha is visible.
        device.RenderState.AlphaBlendEnable = True
        device.Material = m_material
        m_model.Render(device, True)

        ' reset the material
        Dim mtrl As New Direct3D.Material
        ' Putting back a plain white material keeps this gib's material from tinting whatever
        ' draws next.
        mtrl.Ambient = Color.White
        mtrl.Diffuse = Color.White
        device.Material = mtrl

        ' reset the Direct3D alpha, texture states
        device.SetTextureStageState(0, Direct3D.TextureStageStates.ColorOperation, Direct3D.TextureOperation.Modulate)
        ' Stage 0 alpha goes back to texture alpha alone, which undoes the constant modulation set
        ' during the fade.
        device.SetTextureStageState(0, Direct3D.TextureStageStates.AlphaOperation, Direct3D.TextureOperation.SelectArg1)

    End Sub

    Public Overrides Sub OnFrameUpdate()

        'Take care of movement updates, etc. 
        UpdateHeading()
        UpdatePosition()

    End Sub

    Public Overrides Sub Think()
        ' The gib only marks itself here; it is not taken out of any list by this method.
        If g_elapsedTime > m_removeTime Then
            m_BRemoveMe = True
        End If
    End Sub
End Class
