Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports MFCore
''' <summary>
''' Base for objects that collide, take damage and can be destroyed. Subclasses supply the model,
''' damage handling and hit response.
''' </summary>
Public MustInherit Class CInteractingObject
    Inherits CMovingObject
#Region "Members"
    Public m_bodyType As EBodyType

    Protected m_eyePosition As Vector3 'used for AI for line of sight calculation through eyes

    Public m_atRestOnWorld As Boolean
    Public m_collisionCheckType As ECollisionCheck 'ECollisionCheckType enum type boxes or sphere

    Public m_collisionTested As Boolean

    Public m_bbMin As Vector3 'bounding box min.
    Public m_bbMax As Vector3 'bounding box max.
    
    Public m_mass As Integer
    Public m_appearanceOnRadar As EAppearanceOnRadar

  
    Public m_typeCode As Integer
    Public m_semimajorA As Single
    Public m_semiminorB As Single
    Public m_flag1, m_flag2 As Boolean
    Public m_MyCurrentEnemy As CInteractingObject
#End Region

#Region "Accessors"
    Public Overridable Sub ImpactSound()

    End Sub

    Public Overridable ReadOnly Property BoundingSphereCenter() As Vector3
        Get
            Return Me.m_Position
        End Get
    End Property

    Public Overridable Function GetHealthState() As EHealth
        'Start by calculating the state that the creature is in
        Dim iCurrentHealth As Integer = Me.Health

        ' Health bands are 90 up to max, 61-89, 36-60 and 1-35. Anything else reports DESTROYED,
        ' including 0, negatives and health above m_maxHealth. For example, 120 with a max of 100
        ' gives DESTROYED.
        If (iCurrentHealth >= 90) AndAlso (iCurrentHealth <= m_maxHealth) Then
            Return EHealth.HEALTHY
        ElseIf (iCurrentHealth >= 61) AndAlso (iCurrentHealth <= 89) Then 'lightly damaged
            Return EHealth.LIGHTLYDAMAGED
        ElseIf (iCurrentHealth >= 36) AndAlso (iCurrentHealth <= 60) Then ' moderately damaged
            Return EHealth.MODERATELYDAMAGED
        ElseIf (iCurrentHealth >= 1) AndAlso (iCurrentHealth <= 35) Then ' heavily damaged
            Return EHealth.HEAVILYDAMAGED
        Else 'destroyed
            Return EHealth.DESTROYED
        End If
    End Function

    Public Overridable ReadOnly Property EyePosition() As Vector3
        Get
            Return m_eyePosition
        End Get
    End Property

    Default Public Overridable ReadOnly Property GunOrigin(ByVal gunLocation As EGunPosition) As Vector3
        Get
            Return Me.m_Position
        End Get
    End Property

    Public Overridable ReadOnly Property AimDirection() As Vector3
        Get
            Return m_Forward
        End Get
    End Property

#End Region

#Region "Methods"
    Friend Overrides Sub ProcessInput(ByVal inputName As String, ByVal parameter As String)
        'override ProcessInput. A CMovingObject object responds to velocity inputs, 
        'whereas a CInteractingObject considers it an attempt by the player to "Break" the object

        Select Case inputName
            Case "Break"
                ' Break destroys the object with no attacker, so every Destroyed override must
                ' accept Nothing. A health kit broken this way grants no health.
                Me.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
            Case Else
                MyBase.ProcessInput(inputName, parameter)
        End Select

    End Sub

    MustOverride Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
    MustOverride Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Vector3, _
                               ByVal vecHitPoint As Vector3, ByVal objectType As ECollidedObjectType)
    MustOverride Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
    MustOverride ReadOnly Property Model() As CModel

    Friend Overridable Sub AlertSound()

    End Sub
    Friend Overridable Sub DeathSound()

    End Sub

    ''' <summary>
    ''' Sets the scaling and rederives the radius and the bounding box from the given model. The
    ''' current model rotation is kept.
    ''' </summary>
    Public Overloads Sub SetScalingMatrix(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal model As CModel)
        ' call parent to do basic work first
        Dim scalingMatrix As Matrix = Matrix.Scaling(x, y, z)
        Me.SetScalingMatrix(scalingMatrix)

        Dim max As Single

        max = System.Math.Max(x, y)
        max = System.Math.Max(z, max)
        ' The largest axis scale is used so the sphere still encloses the scaled model. For
        ' example, scale (1, 2, 3) with bounding radius 4 gives 12.
        m_radius = model.m_boundingRadius * max

        ' and transform bounding box if necessary
        scalingMatrix *= Me.ModelRotationMatrix

        ' transform bounding box for this scaling
        m_bbMin = Vector3.TransformCoordinate(model.m_bbMin, scalingMatrix)
        m_bbMax = Vector3.TransformCoordinate(model.m_bbMax, scalingMatrix)

        ' this is a new set of min/max points, check to reorder them if necessary
        Dim temp As Single
        ' Rotation or negative scale can swap the transformed corners. These swaps restore min <=
        ' max on each axis.
        If m_bbMin.X > m_bbMax.X Then
            temp = m_bbMin.X
            m_bbMin.X = m_bbMax.X
            m_bbMax.X = temp
        End If
        If m_bbMin.Y > m_bbMax.Y Then
            temp = m_bbMin.Y
            m_bbMin.Y = m_bbMax.Y
            m_bbMax.Y = temp
        End If
        If m_bbMin.Z > m_bbMax.Z Then
            temp = m_bbMin.Z
            m_bbMin.Z = m_bbMax.Z
            m_bbMax.Z = temp
        End If
    End Sub

    ''' <summary>
    ''' Sets the rotation and recomputes the bounding box with scaling applied before rotation,
    ''' matching the render order. The radius is not recomputed here.
    ''' </summary>
    Public Overloads Sub SetModelRotationMatrix(ByVal rotationMatrix As Matrix, _
    ByVal model As CModel)
        ' call parent to do basic work
        Me.SetModelRotationMatrix(rotationMatrix)


        ' and again - transform bounding box if necessary
        rotationMatrix = Me.ScalingMatrix * rotationMatrix

        ' transform bounding box for this scaling
        m_bbMin = Vector3.TransformCoordinate(model.m_bbMin, rotationMatrix)
        m_bbMax = Vector3.TransformCoordinate(model.m_bbMax, rotationMatrix)

        ' this is a new set of min/max points, check to reorder them if necessary
        Dim temp As Single
        If m_bbMin.X > m_bbMax.X Then
            temp = m_bbMin.X
            m_bbMin.X = m_bbMax.X
            m_bbMax.X = temp
        End If
        If m_bbMin.Y > m_bbMax.Y Then
            temp = m_bbMin.Y
            m_bbMin.Y = m_bbMax.Y
            m_bbMax.Y = temp
        End If
        If m_bbMin.Z > m_bbMax.Z Then
            temp = m_bbMin.Z
            m_bbMin.Z = m_bbMax.Z
            m_bbMax.Z = temp
        End If
    End Sub

    ''' <summary>
    ''' The test is distance only, with no occlusion check. The player must be strictly closer than
    ''' 512 units.
    ''' </summary>
    Public Overridable Function CanSeePlayer() As Boolean
        'Assume that if the player is within a reasonable distance then this
        'creature can "see" the player
        If Vector3.Length(m_Position - My.Globals.g_player.m_Position) < 512 Then
            'The player is within visible range of the creature so it can now see
            'the player. We should also alert all other creatures within a radius
            'that the player has been seen.
            Return True
        Else
            'Player out of visible range of the creature
            Return False
        End If
    End Function
#End Region

End Class
