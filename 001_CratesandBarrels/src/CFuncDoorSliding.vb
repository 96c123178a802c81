' Runs a map door brush that slides in a straight line. ProcessProperties turns the entity's
' key-values into a unit move direction, a speed, start and stop sounds, a wait time and a travel
' distance. ProcessInput maps the Open and Close inputs to ChangeDoorState, which plays the start
' sound and sets Opening or Closing. Render draws the brush offset from m_origin by the current
' position. Damage, collisions and device events are ignored, and the door has no model of its
' own.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports MFCore
Imports CratesandBarrels.My

Partial Public Class CFuncDoorSliding
    Inherits CBrushObject
    ''' <summary>
    ''' ChangeDoorState sets Opening or Closing; OnFrameUpdate moves the door and sets Open or
    ''' Closed when it arrives.
    ''' </summary>
    Private m_doorState As EDoorState
    ''' <summary>
    ''' Unit vector that stays unchanged when movedir is missing or invalid.
    ''' </summary>
    Private m_moveDirection As Vector3
    Private m_moveSpeed As Single
    Private m_moveDistance As Single
    Private m_startSound As String
    Private m_stopSound As String
    Private m_wait As Single
    ''' <summary>
    ''' Handle returned by the sound manager for the start sound.
    ''' </summary>
    Private m_startMovingSoundIndex As Integer
    Private m_closeTime As Single
    Private m_origin As Vector3

    Public ReadOnly Property DoorState() As EDoorState
        Get
            Return Me.m_doorState
        End Get
    End Property

    Public ReadOnly Property Origin() As Vector3
        Get
            Return Me.m_origin
        End Get
    End Property

    Protected Overrides Sub ProcessProperties()
        MyBase.ProcessProperties()

        Dim lipAmount As Single = 0

        If (Me.m_Properties.ContainsKey("movedir") = True) Then
            ' movedir holds two whitespace-separated angles in degrees. The second is the tilt
            ' from +Z, and the first plus 90 gives the azimuth. Example: "90 90" gives tilt 90 and
            ' azimuth 180, so the direction is (-1, 0, 0). Fewer than two parts or a part that is
            ' not a number throws, and only a warning is logged.
            Dim moveAngles As String() = Me.m_Properties("movedir").Split
            Try
                Dim tilt As Single = (Math.PI * CSng(moveAngles(1)) / 180)
                Dim azimuth As Single = (Math.PI * (90 + CSng(moveAngles(0))) / 180)

                Dim x As Single = Math.Sin(tilt) * Math.Cos(azimuth)
                Dim y As Single = Math.Sin(tilt) * Math.Sin(azimuth)
                Dim z As Single = Math.Cos(tilt)

                Me.m_moveDirection = Vector3.Normalize(New Vector3(x, y, z))
            Catch ex As Exception
                g_Console.AddMessage("Invalid angles specified for entity: " + Me.m_Properties("movedir"), EConsoleMessageType.Warning)
            End Try
        End If

        If (Me.m_Properties.ContainsKey("speed") = True) Then
            ' TryParse writes 0 into the field on failure, so a bad speed, wait or lip becomes 0
            ' rather than keeping its earlier value.
            If (Single.TryParse(Me.m_Properties("speed"), Me.m_moveSpeed) = False) Then
                g_Console.AddMessage("func_door - Invalid value specified for speed: " + Me.m_Properties("speed"), EConsoleMessageType.Warning)
            End If
        End If

        If (Me.m_Properties.ContainsKey("noise1") = True) Then
            Me.m_startSound = Me.m_Properties("noise1")
        End If

        If (Me.m_Properties.ContainsKey("noise2") = True) Then
            Me.m_stopSound = Me.m_Properties("noise2")
        End If

        If (Me.m_Properties.ContainsKey("wait") = True) Then
            If (Single.TryParse(Me.m_Properties("wait"), Me.m_wait) = False) Then
                g_Console.AddMessage("func_door - Invalid value specified for wait: " + Me.m_Properties("wait"), EConsoleMessageType.Warning)
            End If
        End If

        If (Me.m_Properties.ContainsKey("lip") = True) Then
            If (Single.TryParse(Me.m_Properties("lip"), lipAmount) = False) Then
                g_Console.AddMessage("func_door - Invalid value specified for lip: " + Me.m_Properties("lip"), EConsoleMessageType.Warning)
            End If
        End If

        ' Travel is the box size measured along the move direction, minus the lip. Example: a
        ' 64-unit box moving along (1, 0, 0) or (-1, 0, 0) with lip 8 travels 56. The bounds must
        ' already be set when this runs.
        Me.m_moveDistance = Math.Abs(Vector3.Dot(Me.m_moveDirection, Me.m_bbMax - Me.m_bbMin)) - lipAmount
    End Sub

    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)

    End Sub

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3, ByVal objectType As ECollidedObjectType)

    End Sub

    Public Overrides ReadOnly Property Model() As MFCore.CModel
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)

    End Sub

    Public Overrides Sub OnDestroyDevice()

    End Sub

    Public Overrides Sub OnLostDevice()

    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)

    End Sub

    ''' <summary>
    ''' There is no Return statement, so this returns the Boolean default, False.
    ''' </summary>
    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean

    End Function

    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' Translation only: the brush vertices are already in world space, so the door is moved
        ' by how far it has slid from its closed position, without rotation or scaling.
        device.Transform.World = Matrix.Translation(Me.m_Position - Me.m_origin)
        MyBase.Render(device)
    End Sub

    ''' <summary>
    ''' A request is ignored only when the door already rests at that end. A request while moving
    ''' the other way reverses it, and each accepted request replays the start sound.
    ''' </summary>
    Private Sub ChangeDoorState(ByVal state As EDoorState)
        Select Case state
            Case EDoorState.Open
                If (Me.m_doorState <> EDoorState.Open) Then
                    Me.m_startMovingSoundIndex = g_SoundManager.PlayStaticSoundWAV(Me.m_startSound, ESoundType.UI, False)
                    Me.m_doorState = EDoorState.Opening
                End If
            Case EDoorState.Closed
                If (Me.m_doorState <> EDoorState.Closed) Then
                    Me.m_doorState = EDoorState.Closing
                    Me.m_startMovingSoundIndex = g_SoundManager.PlayStaticSoundWAV(Me.m_startSound, ESoundType.UI, False)
                End If
        End Select
    End Sub

    Friend Overrides Sub ProcessInput(ByVal inputName As String, ByVal parameter As String)
        Select Case inputName
            Case "Open"
                Me.ChangeDoorState(EDoorState.Open)
            Case "Close"
                Me.ChangeDoorState(EDoorState.Closed)
            Case Else
                ' Any other input is passed to the base brush.
                MyBase.ProcessInput(inputName, parameter)
        End Select
    End Sub
End Class
