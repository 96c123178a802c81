' A breakable reward crate whose mesh and seven chunk meshes are shared by every instance and
' loaded once by Precache. The constructor reads its health from the skill settings, gives the
' crate a random spin and calls Precache on first use; if loading fails, the new crate marks
' itself for removal. Each frame applies friction and moves the crate. Damage other than insults
' lowers health, and at zero it awards a player score and calls Destroyed. Destroyed removes the
' crate, plays a break sound and spawns seven CGib objects that carry on its motion and scale.
Option Strict On
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class CItemCrate
    Inherits CInteractingObject


    ''' <summary>
    ''' Shared by every crate and set once by Precache; Model and Mesh both read it.
    ''' </summary>
    Private Shared m_model As MFCore.CModel
    ''' <summary>
    ''' Seven chunk models, one per gib spawned in Destroyed; slot idx holds chunk file number
    ''' gibNumbers(idx) from Precache.
    ''' </summary>
    Private Shared ReadOnly m_gibModels(6) As MFCore.CModel
    ''' <summary>
    ''' Precache sets this True before loading and back to False on any load error, so it stays True
    ''' only when the main model and all chunks loaded.
    ''' </summary>
    Private Shared m_graphicsLoaded As Boolean = False

    Public Overrides ReadOnly Property Model() As MFCore.CModel
        Get
            Return m_model
        End Get
    End Property

    Public Overrides ReadOnly Property Mesh() As Microsoft.DirectX.Direct3D.Mesh
        Get
            Return m_model.m_Mesh
        End Get
    End Property

    Public Sub New()


        m_idealSpeed = Speed
        m_bodyType = EBodyType.FRAGILE
        m_collisionCheckType = ECollisionCheck.SPHERE
        Health = CInt(g_config.GetSkillSetting("sk_item_crate_health"))
        ' Rnd() components lie in [0, 1), so the spin axis always points into the positive octant.
        m_rotationAxis = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
        ' Spin speed is Random(15, 75) divided by 100, e.g. 40 gives 0.4.
        m_rotationSpeed = Random(15, 75) / 100.0F

        m_appearanceOnRadar = EAppearanceOnRadar.Reward

        ' After a failed load m_model may already be set, so a later Precache call skips loading
        ' and every later crate also marks itself for removal.
        If m_graphicsLoaded = False Then
            Precache()
            If m_graphicsLoaded = False Then
                ' Returning here skips the scaling matrix and the think schedule, leaving only the
                ' removal flag.
                Me.m_BRemoveMe = True
                Return
            End If
        End If

        ' Destroyed copies this scale to each gib, so the chunks match the crate's size.
        SetScalingMatrix(1.0F, 1.0F, 1.0F, m_model)

        Me.SetNextThink(1)
    End Sub

    ''' <summary>
    ''' Precache all resources used by this class
    ''' </summary>
    Public Shared Sub Precache()
        Dim sError As String = ""

        ' Loading happens only while m_model is Nothing, which makes it once per process on
        ' success.
        If m_model Is Nothing Then
            m_graphicsLoaded = True
            ' ***** create model ********
            m_model = MFCore.CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_item_crate"), 0, g_Device, sError)
            If sError <> "" Then
                ' error creating model
                g_Console.AddMessage("mdl_item_crate model: " & sError, MFCore.EConsoleMessageType.Error)
                m_graphicsLoaded = False
            End If

            ' ***** create gib models ********
            Dim gibNumbers() As Integer = {1, 2, 5, 6, 7, 8, 9}
            For idx As Integer = 0 To 6
                m_gibModels(idx) = MFCore.CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_item_crate_chunk0" & gibNumbers(idx)), 0, g_Device, sError)
                If sError <> "" Then
                    g_Console.AddMessage("mdl_item_crate_chunk0" & gibNumbers(idx) & " model: " & sError, MFCore.EConsoleMessageType.Error)
                    m_graphicsLoaded = False
                End If
            Next
        End If

    End Sub

    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)


        ' Scale and spin act first about the mesh origin, then the mesh is shifted 16 units down Z
        ' before the heading rotation, so heading turns it about a point 16 units from that
        ' origin.
        device.Transform.World = ScalingMatrix * ModelRotationMatrix * _
            Matrix.Translation(0, 0, -16) * _
            Matrix.RotationQuaternion(HeadingQuaternion) * _
            Matrix.Translation(m_Position)
        m_model.Render(device, True)

    End Sub

    Public Overrides Sub OnFrameUpdate()

        If m_spaceFriction = True Then
            Dim currentSpeed As Single = Me.Speed
            ' Speed drops 100 units per second; e.g. 50 with a 0.1 s frame becomes 40, and
            ' anything under 0.1 snaps to 0 so it stops instead of going negative.
            currentSpeed = currentSpeed - 100.0F * g_deltaTime
            If currentSpeed < 0.1 Then currentSpeed = 0.0F
            Me.Speed = currentSpeed
        End If

        UpdateHeading()
        UpdatePosition()

        m_collisionTested = False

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
    ''' Called when a CInteractingObject takes damage
    ''' </summary>
    ''' <param name="attacker">the CBaseClass that caused damage</param>
    ''' <returns>
    '''     True if CBase class is destroyed
    ''' </returns>
    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Insults do nothing; every other damage type subtracts the full amount.
        Select Case damageType
            Case EDamageType.DAMAGE_INSULT
            Case Else
                IncrementHealth(-damageAmount)
                ' Only a health of exactly 0 destroys the crate, and the score goes only to a
                ' CPlayer attacker.
                If Health = 0 Then

                    If TypeOf (attacker) Is CPlayer Then
                        g_BaseForm.m_activeGame.IncrementScore(CInt(g_config.GetSkillSetting("sk_item_crate_score")))
                    End If
                    Destroyed(attacker, damageType)
                    Return True
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Classes that inherit CInteractingObject use this method to handle collisions
    ''' </summary>
    ''' <param name="victim">The object I am colliding with</param><param name="vecHitNormal">the normal vector of what I hit</param><param name="objectType">the type of the object I hit</param>
    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Microsoft.DirectX.Vector3, ByVal vecHitPoint As Microsoft.DirectX.Vector3, ByVal objectType As ECollidedObjectType)
        If objectType = ECollidedObjectType.INTERACTINGOBJECT AndAlso victim IsNot Nothing Then

            ' The crate bounces off the reversed hit normal; the 10 collision damage and the sound
            ' follow only when ElasticCollide returns True.
            If ElasticCollide(Me, victim, -vecHitNormal) Then
                victim.TakeDamage(Me, EDamageType.DAMAGE_COLLISION, 10)
                ImpactSound()
            End If

        Else
            ' Hitting anything else, or a missing victim, breaks the crate with no attacker, so no
            ' score is given.
            Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
        End If
    End Sub

    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)

        ' ***** create gibs *****
        Dim axis As Microsoft.DirectX.Vector3
        Dim spinSpeed As Single
        Dim burstVelocity As Microsoft.DirectX.Vector3
        Dim gib As CGib

        ' Health is forced to 0 because callers such as IHitSomething and the lobby call Destroyed
        ' directly without damaging it first.
        Health = 0
        m_BRemoveMe = True

        g_SoundManager.PlayStaticSound("snd_crate_break" & Random(1, 5), 10, False)


        For idx As Integer = 0 To 6
            ' set a new random gibMovement for each gib
            axis = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
            spinSpeed = Random(75, 250) / 100.0F
            burstVelocity = CBurstVector.GetNextVector() * Random(150, 300)
            ' Each gib starts at the crate's position with the crate's velocity plus its own
            ' burst, a CBurstVector direction scaled by Random(150, 300).
            gib = New CGib(m_gibModels(idx), m_Position, m_velocity + burstVelocity, axis, spinSpeed)
            gib.SetScalingMatrix(ScalingMatrix)

            ' add rotating gib to management objects
            g_ObjectManager.AddObject(gib)
        Next

    End Sub

    Public Overrides Sub ImpactSound()
        g_SoundManager.PlayStaticSound("snd_crate_impact_hard" & Random(1, 5), 10, False)
    End Sub

End Class
