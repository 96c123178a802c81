Partial Public Class CFuncDoorSliding

    ''' <summary>
    ''' The door's brushes, bounds and position come from its map entity (CBrushObject); that
    ''' position, the centre of its brushes, is where it rests closed.
    ''' </summary>
    Public Sub New(ByVal mapEnt As MFCore.CMapEntity)
        MyBase.New(mapEnt)
        Me.m_origin = Me.m_Position
        Me.m_doorState = EDoorState.Closed
    End Sub

    ''' <summary>
    ''' An opening door slides along its move direction at its speed until it has gone its move
    ''' distance, then stays open for wait seconds (for good when wait is negative) and closes;
    ''' a closing door slides back to where it started. Each stop ends the moving sound and plays
    ''' the stop sound, when there is one.
    ''' </summary>
    Public Overrides Sub OnFrameUpdate()
        MyBase.OnFrameUpdate()

        Select Case Me.m_doorState
            Case EDoorState.Opening
                If Me.MoveTo(Me.m_origin + Me.m_moveDistance * Me.m_moveDirection) Then
                    Me.m_doorState = EDoorState.Open
                    Me.m_closeTime = g_elapsedTime + Me.m_wait
                End If
            Case EDoorState.Open
                If Me.m_wait >= 0 AndAlso g_elapsedTime >= Me.m_closeTime Then
                    Me.ChangeDoorState(EDoorState.Closed)
                End If
            Case EDoorState.Closing
                If Me.MoveTo(Me.m_origin) Then
                    Me.m_doorState = EDoorState.Closed
                End If
        End Select
    End Sub

    ''' <summary>
    ''' One frame's slide toward target; True, with the sounds of the stop, once it is there.
    ''' </summary>
    Private Function MoveTo(ByVal target As Vector3) As Boolean
        Dim offset As Vector3 = target - Me.m_Position
        Dim stepLength As Single = Me.m_moveSpeed * g_deltaTime
        If offset.Length > stepLength Then
            Me.m_Position += stepLength * Vector3.Normalize(offset)
            Return False
        End If

        Me.m_Position = target
        g_SoundManager.StopSound(Me.m_startMovingSoundIndex)
        ' noise2 is optional, unlike noise1.
        If Me.m_stopSound <> "" Then g_SoundManager.PlayStaticSoundWAV(Me.m_stopSound, ESoundType.UI, False)
        Return True
    End Function

End Class
