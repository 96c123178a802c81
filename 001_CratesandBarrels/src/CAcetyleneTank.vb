' An acetylene tank that bounces around, slows under friction and takes damage. When its health
' reaches zero it does not vanish: Destroyed starts a looping burn sound and a timer, and the tank
' keeps moving and spinning faster. After 2.8 seconds, or sooner if it is hit again, Explode
' removes it, spawns an explosion and throws 13 gib chunks. Precache must load the shared tank and
' chunk models before any tank renders or explodes.
Option Strict On
Option Explicit On

Imports MFCore
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports CratesandBarrels.My
Public Class CAcetyleneTank
    Inherits CInteractingObject
    ''' <summary>
    ''' Shared by every tank and loaded once by Precache; Render draws it.
    ''' </summary>
    Private Shared m_model As CModel
    ''' <summary>
    ''' Thirteen chunk models, index 0 to 12, loaded from chunk files numbered 1 to 13; Explode
    ''' creates one gib from each.
    ''' </summary>
    Private Shared m_gibModels(12) As CModel
    Private Shared m_graphicsLoaded As Boolean = False

    Private m_preparingToExplode As Boolean
    ''' <summary>
    ''' Guards Explode so its effects happen only once, since both OnFrameUpdate and TakeDamage can
    ''' call it.
    ''' </summary>
    Private m_explodeFunctionCalled As Boolean
    Private m_startExplodeTime As Single
    ''' <summary>
    ''' Handle returned for the looping burn sound, kept so Explode can stop it.
    ''' </summary>
    Private m_explodeSoundIndex As Integer

    Public Shared Sub Precache()
        If m_model Is Nothing Then
            ' Load the tank model
            Dim errorText As String = ""
            ' Set true before loading and cleared if any model reports an error in errorText; a
            ' failed model does not stop the remaining loads.
            m_graphicsLoaded = True
            m_model = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_acetylene_tank"), 0, g_Device, errorText)
            If errorText <> "" Then
                g_Console.AddMessage("mdl_acetylene_tank model: " & errorText, EConsoleMessageType.Error)
                m_graphicsLoaded = False
            End If

            For i As Integer = 0 To 12
                errorText = ""
                ' For example, i = 0 loads "mdl_acetylene_tank_chunk1".
                m_gibModels(i) = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_acetylene_tank_chunk" & (i + 1).ToString), 0, g_Device, errorText)
                If errorText <> "" Then
                    g_Console.AddMessage("mdl_acetylene_tank_chunk" & (i + 1).ToString & " model: " & errorText, EConsoleMessageType.Error)
                    m_graphicsLoaded = False
                End If
            Next
        End If
    End Sub

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3, ByVal objectType As ECollidedObjectType)
        ImpactSound()
        ' Another object gets an elastic collision along the reversed normal and 20 collision
        ' damage; anything else makes the tank bounce off the world.
        If objectType = ECollidedObjectType.INTERACTINGOBJECT AndAlso victim IsNot Nothing Then
            ElasticCollide(Me, victim, -vecHitNormal)
            victim.TakeDamage(Me, EDamageType.DAMAGE_COLLISION, 20)
        Else
            BounceOffWorld(vecHitNormal)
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

    Public Overrides Sub Render(ByRef device As Device)
        ' Scaling is applied first, then model rotation, then heading, then translation to the
        ' position.
        device.Transform.World = Me.ScalingMatrix * Me.ModelRotationMatrix * Matrix.RotationQuaternion(Me.HeadingQuaternion) * Matrix.Translation(m_Position)

        m_model.Render(device, True)
    End Sub

    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Once it is burning, any damage, even an insult, detonates it.
        If m_preparingToExplode Then
            ' The acetylene tank is already cooking off, another hit sets it off at once
            Explode()
            Return True
        End If
        Select Case damageType
            Case EDamageType.DAMAGE_INSULT
                ' Can't insult the acetylene tank
            Case Else
                IncrementHealth(-damageAmount)
                If Health = 0 Then
                    ' If the player is the one destroying it, increment players score.
                    Dim awardScore As Boolean
                    ' Only the player, or a projectile owned by the player, earns score.
                    If TypeOf attacker Is CPlayer Then
                        awardScore = True
                    ElseIf TypeOf attacker Is CProjectile Then
                        If (CType(attacker, CProjectile)).m_owner Is g_player Then
                            awardScore = True
                        End If
                    End If

                    If awardScore Then g_BaseForm.m_activeGame.IncrementScore(CInt(g_config.GetSkillSetting("sk_acetylene_tank_score")))

                    Destroyed(attacker, damageType)
                    Return True
                End If
        End Select
        Return False
    End Function

    Public Overrides Sub OnFrameUpdate()
        If m_preparingToExplode Then
            ' This tank is already burning, get ready to explode
            If g_elapsedTime > (m_startExplodeTime + 2.8F) Then
                ' Do the nasty boom
                Explode()
            Else
                ' Increase the spin speed while burning
                m_rotationSpeed += (8 * g_deltaTime)
            End If
        End If

        Dim newSpeed As Single = Me.Speed
        ' Friction removes 100 units of speed per second; at speed 50 and a 0.016 s frame the new
        ' speed is 48.4. Speeds below 0.1 snap to 0 so the tank comes to rest.
        newSpeed -= (100 * g_deltaTime)
        If newSpeed < 0.1 Then newSpeed = 0
        Me.Speed = newSpeed

        UpdateHeading()
        UpdatePosition()

        m_collisionTested = False
    End Sub

    Private Sub Explode()
        If m_explodeFunctionCalled = True Then
            ' Already called once
            Return
        End If
        m_explodeFunctionCalled = True

        Health = 0
        ' The removal flag and the stopped burn loop end the tank's life as the explosion and gibs
        ' take over.
        m_BRemoveMe = True
        g_SoundManager.StopSound(m_explodeSoundIndex)
        g_ObjectManager.SpawnExplosion(Me, m_Position, 256, 25)
        Dim gibvelo As Vector3, gib As CGib
        Dim rotationAxis As Vector3, rotationRate As Single
        For i As Integer = 0 To 12
            ' Each of the three Rnd() values lies in [0, 1), so every spin axis lies in the
            ' positive octant.
            rotationAxis = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))

            ' The Random result is divided by 100; for example, 150 gives a spin rate of 1.5.
            rotationRate = (CSng(Random(75, 250)) / 100.0F)
            gibvelo = (CBurstVector.GetNextVector() * CSng(Random(300, 600)))

            ' The tank's own velocity is added to each gib's burst velocity, so the chunks carry
            ' the tank's motion.
            gib = New CGib(m_gibModels(i), Me.m_Position, m_velocity + gibvelo, rotationAxis, rotationRate)
            ' The gibs share the tank's scale, so the chunks match the size of the model that was
            ' drawn.
            gib.SetScalingMatrix(Me.ScalingMatrix)
            g_ObjectManager.AddObject(gib)
        Next
    End Sub

    ''' <summary>
    ''' This does not remove the tank; it stays in play until Explode.
    ''' </summary>
    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        ' The tank starts cooking off with a hiss; OnFrameUpdate sets it off 2.8 s later.
        m_preparingToExplode = True
        m_startExplodeTime = g_elapsedTime
        m_explodeSoundIndex = g_SoundManager.PlayStaticSound("snd_tank_burn", 10, True)
    End Sub

    Public Overrides Sub ImpactSound()
        ' Play a random impact sound for this tank
        g_SoundManager.PlayStaticSound("snd_tank_impact" & Random(1, 3), 10, False, 0)
    End Sub

    Public Overrides ReadOnly Property Model() As CModel
        Get
            Return m_model
        End Get
    End Property

End Class
