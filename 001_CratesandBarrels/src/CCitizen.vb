' Defines a citizen that waits at a start position and bursts into gibs when damaged or when it
' lands too hard. Four body models and four gib models are shared statically and loaded once
' through Precache. m_citizenBody chooses which body Render draws and whether the male or female
' sound lines play. Each frame OnFrameUpdate applies half gravity and moves the citizen. A landing
' on the world either destroys it as a fall death or returns it to its start position at rest, and
' Destroyed spawns eight CGib objects through the global object manager.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports MFCore

Public Class CCitizen
    Inherits CInteractingObject

    ' Methods
    Public Sub New(ByVal body As ECitizenBody, ByVal position As Vector3)
        MyBase.New()
        ' Starts in WaitingForTheBus; m_idealSpeed copies whatever Speed reports at construction.
        Me.m_citizenStatus = ECitizenStatus.WaitingForTheBus
        Me.m_idealSpeed = Me.Speed
        Me.m_bodyType = EBodyType.TOUGH
        ' Starting health comes from the sk_watermelon_health skill setting, yet any TakeDamage
        ' call destroys the citizen regardless of it.
        Me.Health = CType(My.Globals.g_config.GetSkillSetting("sk_watermelon_health"), Integer)
        Me.m_appearanceOnRadar = EAppearanceOnRadar.Reward
        Me.m_collisionCheckType = ECollisionCheck.AABB
        Me.m_citizenBody = body
        ' If the models fail to load, the citizen flags itself for removal and skips the setup
        ' below.
        If Not CCitizen.m_graphicsLoaded Then
            Precache()
            If Not CCitizen.m_graphicsLoaded Then
                Me.m_BRemoveMe = True
                Return
            End If
        End If
        ' The rotation about Z by C_PI / 2 and the unit scale are set against the first body model
        ' for every citizen, whichever body it uses.
        Me.SetModelRotationMatrix(Matrix.RotationZ(C_PI / 2), CCitizen.m_models(0))
        Me.SetScalingMatrix(1!, 1!, 1!, CCitizen.m_models(0))
        Me.m_removeOnRestart = True
        ' m_startPosition keeps the spawn spot so that a slow landing can return the citizen
        ' there.
        Me.m_startPosition = position
        Me.m_Position = position
        Me.SetNextThink(1!)
    End Sub

    Shared Sub Precache()
        ' Loads only while the first body slot is empty. m_graphicsLoaded starts True and any
        ' non-empty loadError clears it, so one failure marks the whole set unloaded.
        If CCitizen.m_models(0) Is Nothing Then
            Dim loadError As String = ""
            CCitizen.m_graphicsLoaded = True
            ' Load order fixes the indices Render uses: 0 and 2 are female bodies and 1 and 3 are
            ' male, so ECitizenBody values must map to the same numbers. Bodies load with
            ' CANCOLLIDE, gibs with CULLBACKFACES.
            CCitizen.m_models(0) = CMediaLibrary.CreateNewModelByName("models/humans/group01/female_01.mdl", ECullBackFaces.CANCOLLIDE, My.Globals.g_Device, loadError)
            If (loadError <> "") Then
                My.Globals.g_Console.AddMessage(("Female1 model: " + loadError), EConsoleMessageType.Error)
                CCitizen.m_graphicsLoaded = False
            End If
            CCitizen.m_models(1) = CMediaLibrary.CreateNewModelByName("models/humans/group01/male_01.mdl", ECullBackFaces.CANCOLLIDE, My.Globals.g_Device, loadError)
            If (loadError <> "") Then
                My.Globals.g_Console.AddMessage(("Male1 model: " + loadError), EConsoleMessageType.Error)
                CCitizen.m_graphicsLoaded = False
            End If
            CCitizen.m_models(2) = CMediaLibrary.CreateNewModelByName("models/humans/group02/female_01.mdl", ECullBackFaces.CANCOLLIDE, My.Globals.g_Device, loadError)
            If (loadError <> "") Then
                My.Globals.g_Console.AddMessage(("Female2 model: " + loadError), EConsoleMessageType.Error)
                CCitizen.m_graphicsLoaded = False
            End If
            CCitizen.m_models(3) = CMediaLibrary.CreateNewModelByName("models/humans/group02/male_04.mdl", ECullBackFaces.CANCOLLIDE, My.Globals.g_Device, loadError)
            If (loadError <> "") Then
                My.Globals.g_Console.AddMessage(("Male2 model: " + loadError), EConsoleMessageType.Error)
                CCitizen.m_graphicsLoaded = False
            End If
            CCitizen.m_gibs(0) = CMediaLibrary.CreateNewModelByName("models/gibs/hgibs_rib.mdl", ECullBackFaces.CULLBACKFACES, My.Globals.g_Device, loadError)
            If (loadError <> "") Then
                My.Globals.g_Console.AddMessage(("citizen gib: " + loadError), EConsoleMessageType.Error)
                CCitizen.m_graphicsLoaded = False
            End If
            CCitizen.m_gibs(1) = CMediaLibrary.CreateNewModelByName("models/gibs/hgibs.mdl", ECullBackFaces.CULLBACKFACES, My.Globals.g_Device, loadError)
            If (loadError <> "") Then
                My.Globals.g_Console.AddMessage(("citizen gib: " + loadError), EConsoleMessageType.Error)
                CCitizen.m_graphicsLoaded = False
            End If
            CCitizen.m_gibs(2) = CMediaLibrary.CreateNewModelByName("models/gibs/hgibs_scapula.mdl", ECullBackFaces.CULLBACKFACES, My.Globals.g_Device, loadError)
            If (loadError <> "") Then
                My.Globals.g_Console.AddMessage(("citizen gib: " + loadError), EConsoleMessageType.Error)
                CCitizen.m_graphicsLoaded = False
            End If
            CCitizen.m_gibs(3) = CMediaLibrary.CreateNewModelByName("models/gibs/hgibs_spine.mdl", ECullBackFaces.CULLBACKFACES, My.Globals.g_Device, loadError)
            If (loadError <> "") Then
                My.Globals.g_Console.AddMessage(("citizen gib: " + loadError), EConsoleMessageType.Error)
                CCitizen.m_graphicsLoaded = False
            End If
        End If
    End Sub

    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        Me.Health = 0
        Me.m_BRemoveMe = True
        ' Plays the same sound whatever the body.
        My.Globals.g_SoundManager.PlayStaticSound("snd_invaders_eatlarge", 10, False, 0)
        Dim gibIndex As Integer
        Dim spinSpeed As Single
        If (damageType = EDamageType.DAMAGE_FALL) Then
            Dim i As Integer = 0
            ' Each of the eight gibs takes one of the four gib models through Random(0, 3), so a
            ' model can repeat.
            Do While (i <= 7)
                gibIndex = My.Globals.Random(0, 3)
                Dim spinAxis As Vector3 = Vector3.Normalize(New Vector3(Rnd, Rnd, Rnd))
                spinSpeed = (CType(My.Globals.Random(75, 250), Single) / 100)
                ' Fall deaths throw gibs with non-negative Z at 300 to 600 and ignore the
                ' citizen's velocity. Other deaths, below, add 150 to 300 along a burst direction
                ' to the citizen's own velocity.
                Dim fallVelocity As Vector3 = (CBurstVector.GetNextVectorNoNegZ * CType(My.Globals.Random(300, 600), Single))
                Dim fallGib As New CGib(CCitizen.m_gibs(gibIndex), Me.m_Position, fallVelocity, spinAxis, spinSpeed)
                fallGib.SetScalingMatrix(Me.ScalingMatrix)
                My.Globals.g_ObjectManager.AddObject(fallGib)
                i = (i + 1)
            Loop
        Else
            Dim j As Integer = 0
            Do While (j <= 7)
                gibIndex = My.Globals.Random(0, 3)
                Dim spinAxis As Vector3 = Vector3.Normalize(New Vector3(Rnd, Rnd, Rnd))
                spinSpeed = (CType(My.Globals.Random(75, 250), Single) / 100)
                Dim directionVector As Vector3 = (CBurstVector.GetNextVector * CType(My.Globals.Random(150, 300), Single))
                Dim gib As New CGib(CCitizen.m_gibs(gibIndex), Me.m_Position, (Me.m_velocity + directionVector), spinAxis, spinSpeed)
                gib.SetScalingMatrix(Me.ScalingMatrix)
                My.Globals.g_ObjectManager.AddObject(gib)
                j = (j + 1)
            Loop
        End If
    End Sub

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3, ByVal objectType As ECollidedObjectType)
        ' Reacts only to world contact (no victim) before first coming to rest; once
        ' m_atRestOnWorld is set, later world hits are ignored.
        If ((victim Is Nothing) And Not Me.m_atRestOnWorld) Then
            ' Falling faster than 32 kills: a Z velocity of -40 destroys the citizen while -20
            ' lands it.
            If (Me.m_velocity.Z < -32!) Then
                Me.Destroyed(Nothing, EDamageType.DAMAGE_FALL)
            Else
                Me.m_atRestOnWorld = True
                Me.m_velocity = Vector3.Empty
                ' A slow landing puts the citizen back at its start position and resets the
                ' rotation to zero about m_Up. Heading and position are then refreshed at once.
                Me.m_Position = Me.m_startPosition
                Me.m_rotationAxis = Me.m_Up
                Me.m_rotationAngle = 0!
                Me.UpdateHeading()
                Me.UpdatePosition()
            End If
        End If
    End Sub

    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub

    Public Overrides Sub OnDestroyDevice()
    End Sub

    Public Overrides Sub OnLostDevice()
    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub


    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)
        device.Transform.World = ((Me.ScalingMatrix * Me.ModelRotationMatrix) * Microsoft.DirectX.Matrix.RotationQuaternion(Me.HeadingQuaternion) * Microsoft.DirectX.Matrix.Translation(Me.m_Position))
        CCitizen.m_models(CType(Me.m_citizenBody, Integer)).Render(device, True)
    End Sub


    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Any damage amount destroys the citizen at once, and False is returned even then.
        Me.Destroyed(attacker, damageType)
        Return False
    End Function


    Public Overrides Sub OnFrameUpdate()
        Me.UpdateHeading()
        Me.UpdatePosition()
        Me.m_collisionTested = False
    End Sub


    Public Sub ComeGetMeSound()
        If Me.IsMale Then
            My.Globals.g_SoundManager.PlayStaticSound("snd_male_overhere1", 10, False, 0)
        Else
            My.Globals.g_SoundManager.PlayStaticSound("snd_female_overhere1", 10, False, 0)
        End If
    End Sub

    Public Sub HelpMeSound()
        If Me.IsMale Then
            ' Male help lines take a suffix from Random(1, 4), female ones from Random(1, 3).
            My.Globals.g_SoundManager.PlayStaticSound(("snd_male_help" + CType(My.Globals.Random(1, 4), String)), 10, False, 0)
        Else
            My.Globals.g_SoundManager.PlayStaticSound(("snd_female_help" + CType(My.Globals.Random(1, 3), String)), 10, False, 0)
        End If
    End Sub

    Public Sub HeadcrabWarning()
        If Me.IsMale Then
            My.Globals.g_SoundManager.PlayStaticSound(("snd_male_headcrabs" + CType(My.Globals.Random(1, 2), String)), 10, False, 0)
        Else
            My.Globals.g_SoundManager.PlayStaticSound(("snd_female_headcrabs" + CType(My.Globals.Random(1, 2), String)), 10, False, 0)
        End If
    End Sub

    Public Sub Scream()
        If Me.IsMale Then
            My.Globals.g_SoundManager.PlayStaticSound("snd_male_scream", 10, False, 0)
        Else
            My.Globals.g_SoundManager.PlayStaticSound("snd_female_scream", 10, False, 0)
        End If
    End Sub

    Protected Overrides Sub UpdatePosition()
        If Me.m_affectedByGravity Then
            ' Only half of sk_gravity is applied: gravity 600 over a 0.02 s frame takes 6 off the
            ' Z velocity.
            Me.m_velocity.Z = (Me.m_velocity.Z - (((0.5! * My.Globals.g_config.GetSkillSetting("sk_gravity")) * My.Globals.g_deltaTime)))
        End If
        ' Euler step that uses the velocity just updated above.
        Me.m_Position = (Me.m_Position + (Me.m_velocity * My.Globals.g_deltaTime))
        ' Falling below Z -16384 flags the citizen for removal.
        If (Me.m_Position.Z < -16384!) Then
            Me.m_BRemoveMe = True
        End If
    End Sub


    ' Properties
    Public ReadOnly Property IsMale() As Boolean
        Get
            ' Only the two male bodies count as male; both female bodies fall through to False.
            If ((Me.m_citizenBody = ECitizenBody.Male1) OrElse (Me.m_citizenBody = ECitizenBody.Male2)) Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Model() As MFCore.CModel
        Get
            ' Returns the first body model whatever m_citizenBody holds.
            Return CCitizen.m_models(0)
        End Get
    End Property


    ' Fields
    Public m_citizenBody As ECitizenBody
    Public m_citizenStatus As ECitizenStatus
    Private Shared m_gibs(3) As CModel
    Private Shared m_graphicsLoaded As Boolean = False
    Private Shared m_models(3) As CModel
    ''' <summary>
    ''' Spawn position restored on a slow landing.
    ''' </summary>
    Private m_startPosition As Vector3
    Public m_spawnPoint As CSpawnPoint
End Class
