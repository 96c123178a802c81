' Defines a spinning projectile that draws one of four gib models, picked when it is built. The
' shared model array is loaded once by Precache on the first construction. If any model fails to
' load, the new instance flags itself for removal and skips its scaling and first think. After
' that, OnFrameUpdate moves and turns it each frame, Render draws it, and Think checks every 0.1
' until it is more than 4000 units from the origin, when it asks to be removed. The damage,
' collision and device callbacks are empty, so hits and damage do not change it.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class CBarnacleBarf
    Inherits CProjectile


    ''' <summary>
    ''' Index into m_models for this instance, fixed at construction and read by Render.
    ''' </summary>
    Private m_modelIndex As Integer

    ''' <summary>
    ''' Shared by all instances. Precache fills slots 0 to 3, and m_modelIndex selects among them.
    ''' </summary>
    Private Shared m_models(3) As MFCore.CModel
    Private Shared m_graphicsLoaded As Boolean = False
    ''' <summary>
    ''' Returns slot 0 whatever model this instance draws, and the constructor's scaling is also
    ''' computed from slot 0.
    ''' </summary>
    Public Overrides ReadOnly Property Model() As MFCore.CModel
        Get
            Return m_models(0)
        End Get
    End Property

    Public Sub New(ByVal vecStart As Vector3, ByVal vecDirection As Vector3, ByVal speed As Single, ByVal owner As CBaseObject)
        m_owner = owner
        m_Position = vecStart
        m_velocity = speed * vecDirection
        m_mass = 1
        m_radius = 8
        ' Random unit spin axis plus a spin rate of Random(15, 75) / 10; for example a roll of 30
        ' gives 3.0.
        m_rotationAxis = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
        m_rotationSpeed = Random(15, 75) / 10
        If m_graphicsLoaded = False Then
            Precache()
            If m_graphicsLoaded = False Then
                m_BRemoveMe = True
                Exit Sub
            End If
        End If
        SetScalingMatrix(1.5, 1.5, 1.5, m_models(0))

        ' m_modelIndex indexes the four-slot array, so this call must stay within 0 to 3.
        m_modelIndex = Random(0, 3)
        SetNextThink(1)
    End Sub

    Public Shared Sub Precache()
        ' Only slot 0 is tested, so once it exists later calls return without retrying, and a
        ' failure recorded on an earlier call stays in m_graphicsLoaded.
        If m_models(0) Is Nothing = False Then Exit Sub
        Dim errortext As String = ""
        ' Starts as True, and any load that reports error text clears it; later loads still run so
        ' every failure is logged.
        m_graphicsLoaded = True
        m_models(0) = MFCore.CMediaLibrary.CreateNewModelByName("models/gibs/hgibs_rib.mdl", 0, g_Device, errortext)
        If errortext <> "" Then g_Console.AddMessage("barnacle barf: " & errortext, MFCore.EConsoleMessageType.Error) : m_graphicsLoaded = False
        errortext = ""
        m_models(1) = MFCore.CMediaLibrary.CreateNewModelByName("models/gibs/hgibs.mdl", 0, g_Device, errortext)
        If errortext <> "" Then g_Console.AddMessage("barnacle barf: " & errortext, MFCore.EConsoleMessageType.Error) : m_graphicsLoaded = False
        errortext = ""
        m_models(2) = MFCore.CMediaLibrary.CreateNewModelByName("models/gibs/hgibs_scapula.mdl", 0, g_Device, errortext)
        If errortext <> "" Then g_Console.AddMessage("barnacle barf: " & errortext, MFCore.EConsoleMessageType.Error) : m_graphicsLoaded = False
        errortext = ""
        m_models(3) = MFCore.CMediaLibrary.CreateNewModelByName("models/gibs/hgibs_spine.mdl", 0, g_Device, errortext)
        If errortext <> "" Then g_Console.AddMessage("barnacle barf: " & errortext, MFCore.EConsoleMessageType.Error) : m_graphicsLoaded = False

    End Sub

    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As CratesandBarrels.EDamageType)

    End Sub

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3, ByVal objectType As CratesandBarrels.ECollidedObjectType)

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
        ' Row-vector order: scale first, then the model's own spin, then heading, then translation
        ' to the world position.
        device.Transform.World = ScalingMatrix * ModelRotationMatrix * Matrix.RotationQuaternion(HeadingQuaternion) * Matrix.Translation(m_Position)
        m_models(m_modelIndex).Render(device, True)
    End Sub

    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As CratesandBarrels.EDamageType, ByVal damageAmount As Integer) As Boolean

    End Function

    Public Overrides Sub Think()
        ' The distance is measured from the world origin, not from the launch point.
        If Vector3.Length(m_Position) > 4000 Then
            m_BRemoveMe = True
        End If
        SetNextThink(0.1)
    End Sub

    Public Overrides Sub OnFrameUpdate()
        UpdateHeading()
        UpdatePosition()
        ' Cleared after moving each frame so the object is treated as untested for collisions
        ' again.
        m_collisionTested = False
    End Sub


End Class
