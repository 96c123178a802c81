Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports MFCore


''' <summary>
''' Door that swings about a pivot between closed (angle 0) and its swing angle. Any damage, or any
''' collision it reports, removes it.
''' </summary>
Public Class CPropDoorRotating
    Inherits CInteractingObject

    ''' <summary>
    ''' Takes degrees and drops the sign, since direction comes from the sign of the swing angle.
    ''' For example, 90 becomes about 1.571 radians.
    ''' </summary>
    Public WriteOnly Property SwingSpeed() As Single
        Set(ByVal Value As Single)
            Value = Math.Abs(Value)
            m_swingSpeed = Math.PI * Value / 180  'convert to radians
        End Set
    End Property
    Public WriteOnly Property SwingAngle() As Single
        Set(ByVal Value As Single)
            ' Clamped to ±179 degrees, so 200 becomes 179. The "distance" property sets the same
            ' field without this clamp.
            If Value > 179 Then Value = 179
            If Value < -179 Then Value = -179
            m_swingAngle = Math.PI * Value / 180 'convert to radians 
        End Set
    End Property
    Public Overrides ReadOnly Property Model() As CModel
        Get
            ' Models are cached by name and shared by every door that uses the same name.
            Return m_models.Item(m_modelName)
        End Get
    End Property
    Friend ReadOnly Property DoorState() As EDoorState
        Get
            Return m_doorState
        End Get
    End Property

    Private m_doorState As EDoorState = EDoorState.Closed
    Private m_swingAngle As Single
    Private m_swingSpeed As Single
    Private m_stopAngle As Single
    Friend m_swingOffset As Vector3
    Friend m_hiddenObject As CInteractingObject

    Private Shared m_models As Dictionary(Of String, CModel) = New Dictionary(Of String, CModel)
    Private Shared m_graphicsLoaded As Boolean = False

    Public Sub New(ByVal modelName As String)
        m_collisionCheckType = ECollisionCheck.AABB
        ' Doors swing about the vertical.
        m_rotationAxis = New Vector3(0, 0, 1)
        ' An empty name removes the door at once and no think is scheduled.
        If modelName = "" Then
            m_BRemoveMe = True
            Exit Sub
        Else
            ' If the model is NOT already in the dictionary, then create it and add
            ' it to the dictionary.  Otherwise, use the model already in the dictionary...
            If Not m_models.ContainsKey(modelName) Then
                Dim new_model As CModel = Nothing
                Dim errorString As String = ""
                ' Failure is reported through errorString. A Nothing model with no error leaves
                ' m_modelName unset.
                new_model = MFCore.CMediaLibrary.CreateNewModelByName(modelName, 0, g_Device, errorString)
                If errorString <> "" Then
                    g_Console.AddMessage("prop_door_rotating: " & errorString, MFCore.EConsoleMessageType.Error)
                    m_BRemoveMe = True
                    Exit Sub
                End If
                If Not new_model Is Nothing Then
                    m_models.Add(modelName, new_model)
                    m_modelName = modelName
                End If
            Else
                m_modelName = modelName
            End If
        End If

        SetNextThink(1.0F)
    End Sub

    Friend Overrides Sub Spawn()
        ' Needs m_modelName to be in the cache. Applies a 1.25 scale and a quarter turn about Z
        ' added to the placed Z angle.
        SetScalingMatrix(1.25F, 1.25F, 1.25F, m_models(m_modelName))
        SetModelRotationMatrix(Matrix.RotationZ(CSng(Math.PI / 2) + m_angles.Z), m_models(m_modelName))
    End Sub

    ''' <summary>
    ''' Rotating between the -offset and +offset translations turns the door about its pivot instead
    ''' of its own origin.
    ''' </summary>
    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' The door's world matrix is composited of five parts:
        '   1) A uniform scaling matrix
        '   2) A model rotation matrix, used to rotate the model so the door's
        '      texture is facing the player
        '   3) A translation matrix used to move the door to the pivot point.
        '   4) A rotation matrix representing the door's current angle.
        '   5) A translation matrix used to move the door to its current position.
        device.Transform.World = ScalingMatrix * ModelRotationMatrix * Matrix.Translation(-m_swingOffset) _
        * Matrix.RotationQuaternion(HeadingQuaternion) * Matrix.Translation(m_swingOffset) * Matrix.Translation(m_Position)
        m_models.Item(m_modelName).Render(device, True)
    End Sub

    Public Overrides Sub OnFrameUpdate()
        UpdateHeading()

        '' Every frame, set this to false so we know it will be checked at
        '' least once next frame.
        m_collisionTested = False
    End Sub
    Protected Overrides Sub UpdateHeading()
        Dim oldAngle As Single = m_rotationAngle
        m_rotationAngle += m_rotationSpeed * g_deltaTime
        ' Opening stops once the angle's size passes the swing angle's size, then snaps exactly to
        ' the swing angle.
        If (m_doorState = EDoorState.Opening And Math.Abs(m_rotationAngle) > Math.Abs(m_swingAngle)) Then
            m_rotationSpeed = 0
            m_rotationAngle = m_swingAngle
            m_doorState = EDoorState.Open
        End If
        ' Closing ends when the angle changes sign, that is when it crosses 0, then snaps to 0. A
        ' close that starts at exactly 0 counts as a sign change and ends at once.
        If (m_doorState = EDoorState.Closing And Math.Sign(oldAngle) <> Math.Sign(m_rotationAngle)) Then
            m_rotationSpeed = 0
            m_rotationAngle = 0
            m_doorState = EDoorState.Closed
            g_SoundManager.PlayStaticSound("snd_door_closed", 10, False, 0)
        End If
        ' Build our quaternion again. 
        m_HeadingQuaternion = Quaternion.RotationAxis(m_rotationAxis, m_rotationAngle)
    End Sub
    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' no vertex buffers to create.
    End Sub
    Public Overrides Sub OnDestroyDevice()
        ' no vertex buffers
    End Sub
    Public Overrides Sub OnLostDevice()
        ' no vertex buffers.
    End Sub
    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' no vertex buffers.
    End Sub
    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Any damage, of any type or amount, removes the door.
        Destroyed(attacker, damageType)
        Return True
    End Function

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Microsoft.DirectX.Vector3, ByVal vecHitPoint As Microsoft.DirectX.Vector3, ByVal objectType As ECollidedObjectType)
        ' Hitting anything is treated as collision damage from the victim.
        Destroyed(victim, EDamageType.DAMAGE_COLLISION)
    End Sub
    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        Health = 0
        m_BRemoveMe = True
    End Sub
    ' Opens or closes the door.  A door which has finished opening will remain open
    ' until commanded to close (by entering this function with state==closed) or destruction.
    ' A door which has finished closing will remain closed until commanded to open
    ' (by entering this function with state==open) or destruction.
    Friend Function SetDoorState(ByVal state As EDoorState) As EDoorState
        Select Case state
            Case EDoorState.Open
                ' An open request while already opening replays the sound. One made while closing
                ' reverses from the current angle.
                If m_doorState <> EDoorState.Open Then
                    m_stopAngle = m_swingAngle
                    g_SoundManager.PlayStaticSound("snd_door_open", 10, False, 0)
                    m_doorState = EDoorState.Opening
                    ' Opening turns toward the sign of the swing angle, and closing turns the
                    ' other way.
                    If m_swingAngle < 0 Then
                        m_rotationSpeed = -m_swingSpeed
                    Else
                        m_rotationSpeed = m_swingSpeed
                    End If
                End If
            Case EDoorState.Closed
                ' No sound plays here. The closed sound plays when UpdateHeading reaches 0.
                If m_doorState <> EDoorState.Closed Then
                    'change direction
                    m_stopAngle = 0
                    m_doorState = EDoorState.Closing
                    If m_swingAngle < 0 Then
                        m_rotationSpeed = m_swingSpeed
                    Else
                        m_rotationSpeed = -m_swingSpeed
                    End If
                End If
        End Select
        Return m_doorState
    End Function
    Protected Overrides Sub ProcessProperties()
        MyBase.ProcessProperties()
        If m_Properties.ContainsKey("axis") Then
            ' Split() breaks on whitespace. Exactly six values are required, but only the first
            ' two are used, as the pivot X and Y. For example, "110 40 0 110 40 64" with a
            ' position of (100, 40, 0) gives an offset of (10, 0, 0).
            Dim values() As String = m_Properties.Item("axis").Split()
            If values.Length = 6 Then
                Try
                    ' A value that cannot be converted throws, is logged as a warning, and leaves
                    ' the previous offset.
                    Dim x As Single = CSng(values(0))
                    Dim y As Single = CSng(values(1))
                    'Since this is 2D we ignore the elevation and just use x and y
                    m_swingOffset = New Vector3(x, y, 0) - m_Position
                    m_swingOffset.Z = 0
                Catch ex As Exception
                    g_Console.AddMessage("Invalid axis specified for entity: " & m_Properties.Item("axis"), EConsoleMessageType.Warning)
                End Try
            End If
        End If

        If m_Properties.ContainsKey("distance") Then
            Dim distance As Single
            ' Values that fail to parse are ignored and the current angle is kept. For example, 90
            ' becomes about 1.5708 radians.
            If Single.TryParse(m_Properties.Item("distance"), distance) Then
                m_swingAngle = Math.PI * (distance) / 180.0  'convert to radians
            End If
        End If

        If m_Properties.ContainsKey("speed") Then
            Dim speed As Single
            If Single.TryParse(m_Properties.Item("speed"), speed) Then
                m_swingSpeed = Math.PI * Math.Abs(speed) / 180.0  'convert to radians
            End If
        End If
    End Sub
End Class
