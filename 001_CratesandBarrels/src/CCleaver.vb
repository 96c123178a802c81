''' <summary>
''' Defines a thrown cleaver projectile that flies straight from its start at a fixed velocity and
''' neither takes damage nor reacts to hits itself. One model is shared statically and loaded once
''' through Precache. OnFrameUpdate moves the cleaver each frame, while Think reschedules itself
''' every 0.1 seconds and removes the cleaver once it is more than 4000 units from the world origin.
''' </summary>
Public Class CCleaver
    Inherits CProjectile

    ' Methods
    ''' <summary>
    ''' A cleaver thrown from vecStart along the unit vector vecDirection at speed units a second.
    ''' If the model cannot be loaded it flags itself for removal.
    ''' </summary>
    Public Sub New(ByVal vecStart As Microsoft.DirectX.Vector3, ByVal vecDirection As Microsoft.DirectX.Vector3, ByVal speed As Single, ByVal owner As CBaseObject)
        Me.m_owner = owner
        Me.m_Position = vecStart
        ' Speed 800 along (1, 0, 0) gives velocity (800, 0, 0).
        Me.m_velocity = speed * vecDirection
        Me.m_mass = 1
        If Not CCleaver.m_graphicsLoaded Then
            CCleaver.Precache()
            If Not CCleaver.m_graphicsLoaded Then
                Me.m_BRemoveMe = True
                Return
            End If
        End If
        ' Drawn at 1.5 times model size; the first Think is scheduled 0.1 s ahead.
        Me.SetScalingMatrix(1.5!, 1.5!, 1.5!, CCleaver.m_model)
        Me.SetNextThink(0.1!)
    End Sub

    Shared Sub Precache()
        ' Loads only while the shared model is unset; a non-empty loadError marks the graphics
        ' unloaded for every cleaver.
        If CCleaver.m_model Is Nothing Then
            Dim loadError As String = ""
            CCleaver.m_graphicsLoaded = True
            CCleaver.m_model = MFCore.CMediaLibrary.CreateNewModelByName("models/props_lab/cleaver.mdl", MFCore.ECullBackFaces.CULLBACKFACES, My.Globals.g_Device, loadError)
            If (loadError <> "") Then
                My.Globals.g_Console.AddMessage(("cleaver: " + loadError), MFCore.EConsoleMessageType.Error)
                CCleaver.m_graphicsLoaded = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing, so a destroy request leaves the cleaver in play.
    ''' </summary>
    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
    End Sub


    ''' <summary>
    ''' Collisions have no effect on the cleaver itself.
    ''' </summary>
    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Microsoft.DirectX.Vector3, ByVal vecHitPoint As Microsoft.DirectX.Vector3, ByVal objectType As ECollidedObjectType)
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
        ' The -16 Y offset comes after scaling and model rotation but before the heading, so the
        ' cleaver turns about a point 16 units from its model origin.
        device.Transform.World = (((Me.ScalingMatrix * Me.ModelRotationMatrix * Microsoft.DirectX.Matrix.Translation(0!, -16!, 0!) * Microsoft.DirectX.Matrix.RotationQuaternion(Me.HeadingQuaternion)) * Microsoft.DirectX.Matrix.Translation(Me.m_Position)))
        ' Drawing is skipped while the graphics are unloaded.
        If CCleaver.m_graphicsLoaded Then CCleaver.m_model.Render(device, True)
    End Sub

    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Always returns False, so no damage ever destroys a cleaver.
        Return False
    End Function


    Public Overrides Sub Think()
        ' Distance is measured from the world origin, not the throw point. Thrown from the origin
        ' at 800 units a second, the cleaver is removed after about 5 seconds, caught within 0.1
        ' s.
        If (Microsoft.DirectX.Vector3.Length(Me.m_Position) > 4000!) Then
            Me.m_BRemoveMe = True
        End If
        Me.SetNextThink(0.1!)
    End Sub


    Public Overrides Sub OnFrameUpdate()
        Me.UpdateHeading()
        Me.UpdatePosition()
        Me.m_collisionTested = False
    End Sub


    ' Properties
    Public Overrides ReadOnly Property Model() As MFCore.CModel
        Get
            Return CCleaver.m_model
        End Get
    End Property


    ' Fields
    Private Shared m_graphicsLoaded As Boolean = False
    Private Shared m_model As MFCore.CModel
End Class
