' Defines a breakable toilet that drifts and spins, and gives score when a player destroys it. Its
' model and seven chunk models are shared by all instances and loaded once by Precache; a toilet
' whose loading failed removes itself. TakeDamage lowers health and hands a kill to Destroyed, and
' any collision reaches Destroyed through IHitSomething. Destroyed flags removal, plays the break
' sound, slimes the player when the player rammed it, and spawns one gib per chunk model.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class CToilet
    Inherits CInteractingObject

    Private Shared m_model As MFCore.CModel

    ''' <summary>
    ''' Holds seven chunk models, suffixes a to g, one for each gib spawned in Destroyed.
    ''' </summary>
    Private Shared m_gibModels(6) As MFCore.CModel

    ''' <summary>
    ''' Set to True at the start of loading and cleared by any load error. The constructor reads it
    ''' to decide whether the new toilet can stay.
    ''' </summary>
    Private Shared m_graphicsLoaded As Boolean = False

    Public Overrides ReadOnly Property Model() As MFCore.CModel
        Get
            Return m_model
        End Get
    End Property

    ''' <summary>
    ''' As with the melon, the first toilet loads the shared models, and one whose models failed
    ''' flags itself for removal.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_idealSpeed = Speed
        m_bodyType = EBodyType.FRAGILE
        m_collisionCheckType = ECollisionCheck.SPHERE
        ' Rnd returns values in [0, 1), so the random spin axis has no negative component.
        m_rotationAxis = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
        ' The spin rate is Random's value divided by 100; for example, 40 gives 0.4.
        m_rotationSpeed = Random(15, 75) / 100.0F
        m_appearanceOnRadar = EAppearanceOnRadar.Reward

        If Not m_graphicsLoaded Then
            Precache()
            If Not m_graphicsLoaded Then
                m_BRemoveMe = True
                ' Exiting here also skips the scaling matrix and the first think.
                Exit Sub
            End If
        End If
        SetScalingMatrix(1.0F, 1.0F, 1.0F, m_model)

        SetNextThink(1.0F)
    End Sub

    Public Shared Sub Precache()
        ' The Nothing check makes loading run once. The flag is set first so that any of the eight
        ' load errors below can clear it, and each error is reported on the console.
        If m_model Is Nothing Then
            m_graphicsLoaded = True
            Dim errstr As String = ""
            m_model = MFCore.CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_toilet"), 0, g_Device, errstr)
            If errstr <> "" Then
                g_Console.AddMessage("mdl_toilet model: " & errstr, MFCore.EConsoleMessageType.Normal)
                m_graphicsLoaded = False
            End If

            Dim letters() As String = {"a", "b", "c", "d", "e", "f", "g"}
            For i As Integer = 0 To 6
                m_gibModels(i) = MFCore.CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_toilet_chunk01" & letters(i)), 0, g_Device, errstr)
                If errstr <> "" Then
                    g_Console.AddMessage("mdl_toilet_gibs01" & letters(i) & " model: " & errstr, MFCore.EConsoleMessageType.Normal)
                    m_graphicsLoaded = False
                End If
            Next
        End If
    End Sub

    Public Overrides Sub OnCreateDevice(ByRef device As Device)
    End Sub

    Public Overrides Sub OnDestroyDevice()
    End Sub

    Public Overrides Sub OnLostDevice()
    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Device)
    End Sub

    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' The matrices apply left to right: scale, then the model's own spin, then the heading,
        ' then the move to the world position.
        device.Transform.World = ScalingMatrix * ModelRotationMatrix * Matrix.RotationQuaternion(HeadingQuaternion) * Matrix.Translation(m_Position)
        m_model.Render(device, True)
    End Sub


    Public Overrides Sub OnFrameUpdate()
        ' Friction cuts speed by 100 units a second and snaps it to 0 below 0.1. Example: a speed
        ' of 50 over a 0.1 second frame drops to 40.
        If m_spaceFriction Then
            Dim sp As Single = Speed
            sp -= 100 * g_deltaTime
            If sp < 0.1 Then
                sp = 0
            End If
            Speed = sp
        End If

        UpdateHeading()
        UpdatePosition()
        ' Cleared after moving so that collision testing for the new position can run again.
        m_collisionTested = False
    End Sub


    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Insults change nothing and return False. Any other damage lowers health, and the call
        ' returns True only when that brings health to 0 and Destroyed runs.
        Select Case damageType
            Case EDamageType.DAMAGE_INSULT
            Case Else
                IncrementHealth(-damageAmount)
                If Health = 0 Then
                    If TypeOf attacker Is CPlayer Then
                        g_BaseForm.m_activeGame.IncrementScore(CInt(g_config.GetSkillSetting("sk_toilet_score")))
                    End If
                    Destroyed(attacker, damageType)
                    Return True
                Else
                    ' A surviving toilet is pushed by a quarter of the attacker's velocity and
                    ' plays one of the hard impact sounds, chosen by Random.
                    m_velocity += (0.25F * attacker.m_velocity)
                    g_SoundManager.PlayStaticSound("snd_item_crate_impact_hard" & CStr(Random(1, 5)), 10, False, 0)
                End If
                Return False
        End Select
        Return False
    End Function

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Microsoft.DirectX.Vector3, ByVal vecHitPoint As Microsoft.DirectX.Vector3, ByVal objectType As ECollidedObjectType)
        ' Any collision breaks the toilet, and the object it hit is passed on as the attacker.
        Destroyed(victim, EDamageType.DAMAGE_COLLISION)
    End Sub


    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        Health = 0
        m_BRemoveMe = True
        Select Case damageType
            Case EDamageType.DAMAGE_COLLISION
                If attacker IsNot Nothing Then
                    ' When the player rams it, the player takes 10 collision damage, is slimed for
                    ' 10 seconds and hears two voice lines, the second 1.2 seconds after the
                    ' first.
                    If TypeOf attacker Is CPlayer Then
                        g_player.TakeDamage(Me, EDamageType.DAMAGE_COLLISION, 10)
                        g_player.m_slimed = True
                        g_player.m_endSlimeTime = g_elapsedTime + 10
                        Dim dialog As New CScriptedDialog
                        Dim time As Single = g_elapsedTime
                        dialog.m_scripts.Add(New CScriptedDialog.Script(time, "snd_toilet_slime", 10))
                        dialog.m_scripts.Add(New CScriptedDialog.Script(time + 1.2F, "snd_barney_ugh", 10))
                        g_ObjectManager.AddObject(dialog)
                    End If
                End If
        End Select

        g_SoundManager.PlayStaticSound("snd_toilet_break", 10, False, 0)

        ' A fall sends the chunks along vectors from GetNextVectorNoNegZ scaled by Random(300,
        ' 600), ignoring the toilet's own velocity. Any other damage adds a burst scaled by
        ' Random(150, 300) to the current velocity, so the chunks keep the toilet's momentum.
        If damageType = EDamageType.DAMAGE_FALL Then
            Dim gib As CGib
            For i As Integer = 0 To 6
                Dim spinAxis As Vector3 = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))

                ' Example: Random gives 75 to 250, so chunks spin at 0.75 to 2.5 radians a second.
                Dim spinSpeed As Single = Random(75, 250) / 100.0F
                Dim vecVelocity As Vector3 = CBurstVector.GetNextVectorNoNegZ * Random(300, 600)
                gib = New CGib(m_gibModels(i), m_Position, vecVelocity, spinAxis, spinSpeed)
                ' Each gib copies the toilet's scale so the chunks match the whole model.
                gib.SetScalingMatrix(ScalingMatrix)
                g_ObjectManager.AddObject(gib)
            Next

        Else
            Dim gib As CGib
            For i As Integer = 0 To 6
                Dim spinAxis As Vector3 = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))

                Dim spinSpeed As Single = Random(75, 250) / 100.0F

                Dim burstVelocity As Vector3 = CBurstVector.GetNextVector * Random(150, 300)
                gib = New CGib(m_gibModels(i), m_Position, m_velocity + burstVelocity, spinAxis, spinSpeed)
                gib.SetScalingMatrix(ScalingMatrix)
                g_ObjectManager.AddObject(gib)
            Next
        End If


    End Sub

End Class
