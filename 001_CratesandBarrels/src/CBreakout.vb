Option Explicit On

Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Collections.Generic
Imports MFCore.Globals
Imports CratesandBarrels.My.Globals
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Brick-breaker mode. Y is sideways and Z is vertical. Walls are at |Y| 480 and Z 330, and the
''' bottom is lost at about Z -440.
''' </summary>
Partial Class CBreakout
    Inherits CBaseGame

    Sub New(ByVal details As GameDetails)
        m_fullLevelPath = g_InstallDirectory + "\levels\" + details.m_levelName
        m_gameName = EGameNames.Breakout
        m_allowExplosions = False
        m_duration = details.m_allowedTime

    End Sub

    Private m_level As Integer = 1
    Private m_playerExtraLives As Integer = 3

    'BIG WAVE VARS
    Private m_bonusLifeScore As Integer

    '***********************************
    'PLAYER VARS
    '***********************************

    'player paddle vars
    Private m_paddle As CBarrel
    Const C_NORMALPADDLESCALE As Single = 1.5
    Const C_MAXPADDLESCALE As Single = 3.0
    Private m_paddleScale As Single = C_NORMALPADDLESCALE 'the X and Y scale is fixed.  The Z scale is what grows.
    Private m_paddleScaleTarget As Single = C_NORMALPADDLESCALE
    Private m_playerRotationAngle As Single 'for player rocket ship
    Private m_playerExtraLivesAngle As Single  'for little extra lives rotating rockets
    Private m_playerStickyBall As Boolean

    'player gun vars
    Private m_weapon As CPropStatic
    Private m_bullets As New Generic.List(Of CProjectile)

    '***********************************
    'bricks and ball
    '***********************************
    Const C_MAXBALLINDEX As Integer = 2
    ''' <summary>
    ''' One slot per ball, 0 to C_MAXBALLINDEX. A slot of Nothing means no ball is there.
    ''' </summary>
    Private m_balls(C_MAXBALLINDEX) As CWatermelon
    Private m_switchAxis As Boolean 'flag to trigger whether to randomly change ball speeds on the x axis from y to z
    Const C_NORMALBALLSPEED As Integer = 400
    Const C_MAXBALLSPEED As Integer = 600
    Private m_ballSpeed As Single
    Private m_ballScale As Single = 1.25
    Private m_ballScaleTarget As Single = 1.25

    'walls (silicone)
    Private m_block As CCrate
    Private m_indestructibleBlock As CPropStatic
    Const C_HSPACING As Integer = 73
    Const C_VSPACING As Integer = 40
    ''' <summary>
    ''' One wall block: its centre, and its colour, where Black means indestructible.
    ''' </summary>
    Private Class CCell
        Public m_position As Vector3
        Public m_color As Color
    End Class
    Private m_matrix As New Generic.List(Of CCell)

    Private m_blocksDestroyed As Integer
    Private m_blocksTotal As Integer

    'powerups
    Private m_activePowerUps As New Generic.List(Of CPowerUp)
    Private m_ballScaleExpireTime As Single
    Private m_paddleScaleExpireTime As Single
    Private m_weaponActive As Boolean
    Private m_weaponExpireTime As Single
    Private m_weaponNextFireTime As Single
    Private m_weaponNextIsLeft As Boolean 'methodical alternation of weapon muzzle flashes on left = True and right = False
    Private m_lastPowerupSpawned As Integer


    'HAZARDS
    Private Class CHazard
        ''' <summary>
        ''' A moving hazard and the time its initial pause at the door ends.
        ''' </summary>
        Public m_obj As CInteractingObject
        Public m_endPauseTime As Single
    End Class
    Private m_hazards As New Generic.List(Of CHazard)
    Private m_nextHazardTime As Single

#Region "CBaseGame overrides"

    Friend Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)

        ' The orthographic width and height equal the client size, so one world unit spans one
        ' pixel.
        m_MainViewProjection = Matrix.OrthoRH(g_BaseForm.ClientRectangle.Width, g_BaseForm.ClientRectangle.Height, 1.0, 10000)
        device.Transform.Projection = m_MainViewProjection

        g_GUIManager.OnResetDevice(device)

    End Sub

    Friend Overrides Sub OnFrameUpdate()

        Dim i As Integer

        MyBase.OnFrameUpdate()

        ' Think runs before this frame's collisions and clears m_interrupt, so an interrupt raised
        ' below is acted on at the next frame's Think.
        Think()

        'move the player
        'MoveObjects I can't move all the stuff here because the friction is based upon
        'the game types.  This game type friction coeff remains constant in x,y and z, unlike others
        m_paddle.OnFrameUpdate()

        'move the entites
        '''''''====================================================================================
        ''''''======MOVE ALL ENEMIES AND PROJECTILES TO NEW POSITIONS THAT WILL BE VALID===========
        '''''''====================================================================================
        Dim elapsedTime As Single = g_elapsedTime
        Dim collisionPointOnSphere As Vector3
        Dim collisionNormalOnPlane As Vector3

        '''CREATE NEW HAZARDS '''''''''''''''''''''''''
        If elapsedTime > m_nextHazardTime AndAlso m_hazards.Count <> 6 AndAlso m_levelState = ELevelState.Running Then
            m_nextHazardTime = elapsedTime + Random(8, 14)
            Dim door As CBaseObject
            If Random(1, 2) = 1 Then
                door = g_ObjectManager.GetObject("door1")
            Else
                door = g_ObjectManager.GetObject("door2")
            End If
            If door IsNot Nothing AndAlso TypeOf door Is CFuncDoorSliding Then
                CType(door, CFuncDoorSliding).ProcessInput("Open", Nothing)
            End If
            Dim haz As New CHazard
            haz.m_endPauseTime = g_elapsedTime + 3.0
            Dim speed As Integer = 50
            ' Weights: 1-6 is an item crate at speed 90, 7-9 a toilet and 10 a roller mine, both
            ' at speed 50.
            Select Case Random(1, 10)
                Case 1 To 6
                    haz.m_obj = New CItemCrate
                    speed = 90
                Case 7 To 9
                    haz.m_obj = New CToilet
                Case 10
                    haz.m_obj = New CRollerMine
            End Select
            haz.m_obj.m_spaceFriction = False
            ' Y is 15 to 30 in either sign, so hazards always have a sideways component.
            ' Normalizing makes the speed exactly the chosen value.
            Dim initial As Vector3 = New Vector3(0, 0, 0)
            initial.Y = Random(15, 30)
            If Random(1, 2) = 1 Then initial.Y = -initial.Y
            initial.Z = Random(0, 30)
            If Random(1, 2) = 1 Then initial.Z = -initial.Z
            With haz.m_obj
                ' Without that door in the level the hazard starts at the middle of the top wall.
                If TypeOf door Is CFuncDoorSliding Then .m_Position = CType(door, CFuncDoorSliding).Origin Else .m_Position = New Vector3(0, 0, 300)
                .m_velocity = speed * Vector3.Normalize(initial)
            End With
            m_hazards.Add(haz)
        End If
        For i = m_hazards.Count - 1 To 0 Step -1
            Dim haz As CHazard = m_hazards(i)
            With haz
                If .m_obj.m_BRemoveMe Then
                    'remove the item crate
                    m_hazards.RemoveAt(i)

                ' A new hazard waits 3 seconds at the door before it moves or collides with balls,
                ' paddle or blocks. Bullets and rendering still see it during the pause.
                ElseIf .m_endPauseTime < elapsedTime Then
                    '''Move all items'''''''''''''''''''''''''''''''''''''
                    'move the items so we can check for collisions
                    'note that the MoveObjects() function applies FRICTION and drops if falling during green spaces
                    .m_obj.m_Position.X = 0
                    .m_obj.OnFrameUpdate()
                    ' pos is the predicted next position. Walls are tested against it so the
                    ' velocity flips before the object crosses |Y| 480 or Z 330.
                    Dim pos As Vector3 = .m_obj.m_Position + g_deltaTime * .m_obj.m_velocity
                    If Math.Abs(pos.Y) > 480 Then
                        'REVERSE VELOCITY ON THE Y TO BOUNCE OFF WALLS
                        .m_obj.m_velocity.Y = -.m_obj.m_velocity.Y
                        .m_obj.ImpactSound()
                    End If
                    If pos.Z > 330 Then
                        'REVERSE VELOCITY ON THE Z TO BOUNCE OFF WALLS
                        .m_obj.m_velocity.Z = -.m_obj.m_velocity.Z
                        .m_obj.ImpactSound()
                    End If
                    ' Objects are lost off the bottom only while Running. In other states they
                    ' keep moving and stay in the list.
                    If pos.Z < -440 AndAlso m_levelState = ELevelState.Running Then
                        m_hazards.RemoveAt(i)
                    Else


                        '''BALL COLLISIONS '''''''''''''''''''''''''''''''''''''
                        'check for collisions with side walls bouncing off of bricks
                        'check for collision between item and ball 
                        For j As Integer = 0 To C_MAXBALLINDEX
                            If m_balls(j) IsNot Nothing AndAlso _
                                Vector3.Length(.m_obj.m_Position - m_balls(j).m_Position) < _
                                    .m_obj.m_radius + m_balls(j).m_radius Then
                                'ball pops and reverses velocity
                                m_balls(j).m_velocity *= -1
                                m_balls(j).OnFrameUpdate() 'get it away from a colliding condition
                                If TypeOf .m_obj Is CToilet Then
                                    .m_obj.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                                    m_targetScore += 125
                                ElseIf TypeOf .m_obj Is CItemCrate Then
                                    .m_obj.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                                    m_targetScore += 125
                                    SpawnRandomPowerup(.m_obj.m_Position)
                                Else
                                    ' A ball only makes a roller mine sound. Roller mines are
                                    ' destroyed by bullets or by touching the paddle, and touching
                                    ' the paddle kills the player.
                                    .m_obj.AlertSound()
                                End If
                            End If
                        Next

                        'if the item hits the paddle it is destroyed
                        If SphereHitAABB(pos, .m_obj.m_radius, m_paddle.m_Position + m_paddle.m_bbMin, m_paddle.m_Position + m_paddle.m_bbMax, collisionPointOnSphere, collisionNormalOnPlane) Then
                            .m_obj.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                            If TypeOf .m_obj Is CRollerMine Then
                                If m_levelState = ELevelState.Running Then
                                    m_interrupt = ELevelInterrupt.PlayerKilled
                                End If
                            End If
                            If TypeOf .m_obj Is CItemCrate Then
                                If m_levelState = ELevelState.Running Then
                                    SpawnRandomPowerup(.m_obj.m_Position)
                                End If
                            End If
                        End If

                        'check for collision with blocks
                        'SO TO FIND THE CONTACT POINT AND NORMAL VECTOR ON THE BLOCK TO 
                        'TO BOUNCE IT DIRECTLY BACK FROM WHERE IT CAME FROM....OR....WE COULD
                        'JUST TEST FOR THE SIDE COLLISIONS.  WELL, WE HAVE THE SIDE COLLISIONS
                        'IMPLEMENTED ALREADY.
                        For j As Integer = m_matrix.Count - 1 To 0 Step -1
                            Dim cellPos As Vector3 = m_matrix(j).m_position
                            If SphereHitAABB(pos, .m_obj.m_radius, cellPos + m_block.m_bbMin, cellPos + m_block.m_bbMax, collisionPointOnSphere, collisionNormalOnPlane) Then

                                'REFLECT BALL OFF THE CRATE CORNER, BASED UPON THE CONTACT POINT AND THE NORMAL
                                'FOR NOW, I AM ONLY CHECKING 2 DIMENSIONS (y and z) BECAUSE THE GEOMETRY IS NOT
                                'YET IN PLACE TO HANDLE A 3 DIMENSIONAL EXPLOSION AND RICOCHET
                                If collisionNormalOnPlane.Y <> 0 Then
                                    .m_obj.m_velocity.Y = Math.Abs(.m_obj.m_velocity.Y) * collisionNormalOnPlane.Y
                                End If
                                If collisionNormalOnPlane.Z <> 0 Then
                                    .m_obj.m_velocity.Z = Math.Abs(.m_obj.m_velocity.Z) * collisionNormalOnPlane.Z
                                End If
                                'MAKE THE SOUND
                                .m_obj.ImpactSound()
                            End If
                        Next

                    End If
                End If
            End With
        Next

        'check for extra life
        If m_currentScore > m_bonusLifeScore Then
            m_bonusLifeScore += g_config.GetSkillSetting("sk_breakout_bonuslife")
            m_playerExtraLives += 1
            If m_playerExtraLives <= g_config.GetSkillSetting("sk_breakout_maxlives") Then
                g_SoundManager.PlayStaticSound("snd_breakout_bonuslife", 10, False, 0)
            Else
                m_playerExtraLives -= 1
            End If
        End If

        '''SPAWN NEW BULLETS '''''''''''''''''''''''''''''''''''''''''''''''
        If m_requestFireWeaponPrimary AndAlso m_weaponActive AndAlso elapsedTime > m_weaponNextFireTime Then
            'weapon fire usage and generation of new bullets
            m_weaponNextFireTime = elapsedTime + 0.15
            Dim pos As Vector3
            If m_weaponNextIsLeft Then
                m_weaponNextIsLeft = False
                ' The left muzzle moves with paddle growth: -78 at scale 1.5, -150 at scale 3.0.
                ' Bullets start 32 units above the paddle, and the offsets match the gun positions
                ' in Render.
                pos = m_paddle.m_Position + New Vector3(0, -78 - 72 * (m_paddleScale / C_NORMALPADDLESCALE - 1), 32)
            Else
                m_weaponNextIsLeft = True
                pos = m_paddle.m_Position + New Vector3(0, 12, 32)
            End If
            m_bullets.Add(New CPlasmaBall(pos, New Vector3(0, 0, 1), 700, Nothing))
            g_SoundManager.PlayStaticSound("snd_shotgun_fire" & Random(1, 2), 10, False, 0)
        End If

        For i = m_bullets.Count - 1 To 0 Step -1
            'check all bullets for collisions and expired lifetimes
            m_bullets(i).OnFrameUpdate()
            ' Bullets are dropped once above Z 500.
            If m_bullets(i).m_Position.Z > 500 Then
                m_bullets.RemoveAt(i)
            Else
                'BULLET COLLISIONS '''''''''''''
                'check for collisions with headcrab crates
                'check for collisions with 2 silicone walls
                Dim hit As Boolean = False
                For j As Integer = m_matrix.Count - 1 To 0 Step -1
                    Dim cellPos As Vector3 = m_matrix(j).m_position
                    If SphereHitAABB(m_bullets(i).m_Position, m_bullets(i).m_radius, cellPos + m_block.m_bbMin, cellPos + m_block.m_bbMax, collisionPointOnSphere, collisionNormalOnPlane) Then

                        ' The bullet is removed at once. The hit flag then skips the hazard test,
                        ' because index i no longer refers to it.
                        m_bullets.RemoveAt(i)
                        ' Black cells are indestructible: they absorb the bullet without breaking
                        ' and never count toward m_blocksDestroyed.
                        If m_matrix(j).m_color <> Color.Black Then
                            SmashCrate(j)
                        End If
                        hit = True
                        Exit For
                    End If
                Next
                If hit Then Continue For

                'check for collision with items
                For j As Integer = m_hazards.Count - 1 To 0 Step -1
                    Dim haz As CHazard = m_hazards(j)
                    If Vector3.Length(haz.m_obj.m_Position - m_bullets(i).m_Position) < _
                            haz.m_obj.m_radius + m_bullets(i).m_radius Then
                        ' Exit For is needed after RemoveAt so that m_bullets(i) is not read again
                        ' for this bullet.
                        m_bullets.RemoveAt(i)
                        If TypeOf haz.m_obj Is CItemCrate Then
                            haz.m_obj.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                            m_targetScore += 125
                            SpawnRandomPowerup(haz.m_obj.m_Position)
                            Exit For
                        Else
                            haz.m_obj.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                            m_targetScore += 125
                            Exit For
                        End If
                    End If
                Next
            End If
        Next


        'MOVE POWERUPS
        For i = m_activePowerUps.Count - 1 To 0 Step -1

            'move the items so we can check for collisions
            'note that the MoveObjects() function applies FRICTION and drops if falling during green spaces
            m_activePowerUps(i).OnFrameUpdate()

            ' Powerups are collected only while user input is allowed. Otherwise they pass through
            ' the paddle and are dropped below Z -450.
            If SphereHitAABB(m_activePowerUps(i).m_Position, m_activePowerUps(i).m_radius, m_paddle.m_Position + m_paddle.m_bbMin, m_paddle.m_Position + m_paddle.m_bbMax, collisionPointOnSphere, collisionNormalOnPlane) AndAlso UserInputAllowed Then
                'collision between powerup and paddle
                m_activePowerUps(i).Destroyed(g_player, EDamageType.DAMAGE_COLLISION)
                m_activePowerUps.RemoveAt(i)
            Else
                If m_activePowerUps(i).m_Position.Z < -450 Then
                    m_activePowerUps.RemoveAt(i)
                End If
            End If
        Next

        ' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' PROGRESS POWERUP TIMERS
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If m_paddleScale < m_paddleScaleTarget Then
            m_paddleScale += 2 * g_deltaTime
            m_paddle.SetScalingMatrix(C_NORMALPADDLESCALE, C_NORMALPADDLESCALE, m_paddleScale, m_paddle.Model)
        Else
            m_paddleScale = m_paddleScaleTarget
            m_paddle.SetScalingMatrix(C_NORMALPADDLESCALE, C_NORMALPADDLESCALE, m_paddleScale, m_paddle.Model)
        End If

        ' PROGRESS BIGPADDLE TIMER
        If elapsedTime > m_paddleScaleExpireTime AndAlso m_paddleScaleTarget <> C_NORMALPADDLESCALE Then
            m_paddleScaleTarget = C_NORMALPADDLESCALE
        End If

        ' PROGRESS GUNSAKIMBO TIMER
        If elapsedTime > m_weaponExpireTime AndAlso m_weaponActive Then
            m_weaponActive = False
        End If

        ' PROGRESS BIGBALLS TIMER
        If elapsedTime > m_ballScaleExpireTime AndAlso m_ballScaleTarget <> 1.25 Then
            m_ballScaleTarget = 1.25
            g_SoundManager.PlayStaticSound("snd_bigballs_expire", 10, False, 0)
        End If

        'GROW AND SHRINK BIG BALLS HERE
        If m_ballScale < m_ballScaleTarget Then
            m_ballScale += 2 * g_deltaTime
        End If
        If m_ballScale > m_ballScaleTarget Then
            m_ballScale -= 2 * g_deltaTime
        End If


        'MOVE BALLS 
        Dim numBalls As Integer = 0
        For j As Integer = 0 To C_MAXBALLINDEX
            If m_balls(j) IsNot Nothing Then
                m_balls(j).OnFrameUpdate()
                Dim pos As Vector3 = m_balls(j).m_Position + g_deltaTime * m_balls(j).m_velocity

                ' DO WALL COLLISIONS 
                'BALLS ALWAYS BOUNCE OFF THE WALLS, NEVER GOING IN A PERFECT DOWN OR JIMMY DOWN DIRECTION
                If Math.Abs(pos.Y) > 480 Then
                    'REVERSE VELOCITY ON THE Y TO BOUNCE OFF WALLS
                    m_balls(j).m_velocity.Y = -m_balls(j).m_velocity.Y
                    m_balls(j).ImpactSound()
                    m_switchAxis = True
                End If
                If pos.Z > 330 Then
                    'REVERSE VELOCITY ON THE Z TO BOUNCE OFF WALLS
                    m_balls(j).m_velocity.Z = -m_balls(j).m_velocity.Z
                    m_balls(j).ImpactSound()
                    m_switchAxis = True
                End If

                'there are no explosions for the ball or paddle
                If pos.Z < -440 AndAlso m_levelState = ELevelState.Running Then
                    'ball destroyed off the bottom and disappears
                    m_balls(j) = Nothing
                Else
                    numBalls += 1

                    'DO PADDLE BOUNCES
                    If SphereHitAABB(pos, m_balls(j).m_radius, m_paddle.m_Position + m_paddle.m_bbMin, m_paddle.m_Position + m_paddle.m_bbMax, collisionPointOnSphere, collisionNormalOnPlane) Then
                        If collisionNormalOnPlane.Y <> 0 Then
                            m_balls(j).m_velocity.Y = Math.Abs(m_balls(j).m_velocity.Y) * collisionNormalOnPlane.Y
                        End If
                        If collisionNormalOnPlane.Z <> 0 Then
                            m_balls(j).m_velocity.Z = Math.Abs(m_balls(j).m_velocity.Z) * collisionNormalOnPlane.Z
                        End If
                        'NOW APPLY A FIXED INTERACTION BASED UPON THE COLLISION POINT AND THE PLAYER VELOCITY?
                        'TO EMULATE PADDLE ACTION ON SPINNING THE BALL
                        m_balls(j).m_velocity.Y += 30 * (34 + m_balls(j).m_Position.Y - m_paddle.m_Position.Y)
                        m_paddle.ImpactSound()
                        m_switchAxis = True
                    End If


                    'check for collisions with the blocks

                    'check for collisions with 2 silicone walls
                    Dim blockImpact As Boolean = False
                    For k As Integer = m_matrix.Count - 1 To 0 Step -1
                        Dim cellPos As Vector3 = m_matrix(k).m_position
                        If SphereHitAABB(pos, m_balls(j).m_radius, cellPos + m_block.m_bbMin, cellPos + m_block.m_bbMax, collisionPointOnSphere, collisionNormalOnPlane) Then

                            'REFLECT BALL OFF THE CRATE CORNER, BASED UPON THE CONTACT POINT AND THE NORMAL
                            'FOR NOW, I AM ONLY CHECKING 2 DIMENSIONS (y and z) BECAUSE THE GEOMETRY IS NOT
                            'YET IN PLACE TO HANDLE A 3 DIMENSIONAL EXPLOSION AND RICOCHET
                            If Not blockImpact Then
                                blockImpact = True
                                If collisionNormalOnPlane.Y <> 0 Then
                                    m_balls(j).m_velocity.Y = Math.Abs(m_balls(j).m_velocity.Y) * collisionNormalOnPlane.Y
                                End If
                                If collisionNormalOnPlane.Z <> 0 Then
                                    m_balls(j).m_velocity.Z = Math.Abs(m_balls(j).m_velocity.Z) * collisionNormalOnPlane.Z
                                End If
                                'MAKE THE SOUND
                                If m_matrix(k).m_color = Color.Black Then m_balls(j).ImpactSound()
                            End If
                            If m_matrix(k).m_color <> Color.Black Then
                                SmashCrate(k)
                            End If
                            m_switchAxis = True
                        End If
                    Next


                    ' RESTRICT VELOCITIES TO NOT BE TOO SLOW AT END OF COLLISIONS
                    '  ''''''''''''''''''''''''''''''''''''''''''''''''''

                    'restrict the velocity to a range of degrees of movement
                    m_balls(j).m_velocity = Vector3.Normalize(m_balls(j).m_velocity)
                    If Math.Abs(m_balls(j).m_velocity.Y) < 0.176 Then
                        ' A nearly vertical path (|Y| under 0.176) gets its sideways Y part raised
                        ' to 0.176 on the side it leans to, and Z is divided by the same factor
                        ' before renormalizing, keeping its sign. Example: (0, 0.1, 0.995) gives
                        ' factor 1.76, then (0, 0.176, 0.565), then about (0, 0.297, 0.955). A
                        ' path straight up or down is taken as leaning 0.1 to the right.
                        If m_balls(j).m_velocity.Y = 0 Then m_balls(j).m_velocity.Y = 0.1
                        Dim factor As Single = 0.176 / Math.Abs(m_balls(j).m_velocity.Y)
                        m_balls(j).m_velocity.Y *= factor
                        m_balls(j).m_velocity.Z /= factor
                        m_balls(j).m_velocity = Vector3.Normalize(m_balls(j).m_velocity)
                    ElseIf Math.Abs(m_balls(j).m_velocity.Z) < 0.36 Then
                        'judging by the Y value means that the ball can't go in a perfect J shape
                        If m_balls(j).m_velocity.Z = 0 Then m_balls(j).m_velocity.Z = 0.1
                        Dim factor As Single = 0.36 / Math.Abs(m_balls(j).m_velocity.Z)
                        m_balls(j).m_velocity.Z *= factor
                        m_balls(j).m_velocity.Y /= factor
                        m_balls(j).m_velocity = Vector3.Normalize(m_balls(j).m_velocity)
                    End If

                    'scale it back to ideal speed
                    m_balls(j).m_velocity *= m_ballSpeed

                    ' m_switchAxis is shared by all balls. A bounce by any ball gives a new random
                    ' spin axis to the next ball that reaches this point, which may be the same
                    ' ball.
                    If m_switchAxis Then
                        m_switchAxis = False
                        m_balls(j).m_rotationAxis = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
                        m_balls(j).m_rotationSpeed = 0.3
                    End If
                End If
            End If
        Next

        ' The count covers only balls still live after this frame. Losing the last one while
        ' Running costs a life.
        If numBalls = 0 Then
            If m_levelState = ELevelState.Running Then
                m_interrupt = ELevelInterrupt.PlayerKilled
            End If
        End If

        Exit Sub
    End Sub

    Friend Overrides Sub Render(ByVal dev As Microsoft.DirectX.Direct3D.Device)

        Dim i As Integer

        'clear zbuffer too
        dev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.Black, 1, 0)

        dev.BeginScene()

        'Set the projection matrix.
        dev.Transform.Projection = m_MainViewProjection
        dev.Transform.View = m_ViewMatrix
        dev.Transform.World = Matrix.Identity


        ' One/One is additive blending, enabled for the whole scene.
        dev.RenderState.SourceBlend = Blend.One
        dev.RenderState.DestinationBlend = Blend.One
        With dev.RenderState
            .AmbientColor = Drawing.Color.DarkGray.ToArgb
        End With
        dev.RenderState.AlphaBlendEnable = True
        dev.RenderState.Lighting = True

        g_world.Render(dev)


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' LOOPER LIVES
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        m_playerExtraLivesAngle += 0.01
        Dim m As Matrix = Matrix.RotationZ(m_playerExtraLivesAngle)
        For i = 0 To m_playerExtraLives - 1
            ' Scale, then tip upright, then spin about a pivot 10 units off the model origin.
            ' Icons stack 25 units apart from Y -450.
            dev.Transform.World = Matrix.Scaling(0.5, 0.5, 0.5) * _
            Matrix.RotationX(Math.PI / 2) * Matrix.Translation(New Vector3(0, 10, 0)) * _
            m * Matrix.Translation(New Vector3(0, -10, 0)) * Matrix.Translation(New Vector3(0, -450 + i * 25, -350))
            m_paddle.Model.Render(dev, True)
        Next

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' PLAYER AVATAR
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If m_levelState <> ELevelState.PlayerKilled Then
            m_paddle.Render(dev)
        End If


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' PLAYER WEAPON
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If m_levelState <> ELevelState.PlayerKilled AndAlso m_weaponActive Then
            m_weapon.SetModelRotationMatrix(Matrix.RotationX(1.75))
            m_weapon.m_Position = m_paddle.m_Position + New Vector3(0, 12, 0)
            m_weapon.Render(dev)
            m_weapon.SetModelRotationMatrix(Matrix.RotationX(1.75) * Matrix.RotationZ(Math.PI))
            m_weapon.m_Position = m_paddle.m_Position + New Vector3(0, -78 - 72 * (m_paddleScale / C_NORMALPADDLESCALE - 1), 0)
            m_weapon.Render(dev)
        End If


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' RENDER BULLETS AND ENTITIES
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        For Each bull As CProjectile In m_bullets
            bull.Render(dev)
        Next

        For i = 0 To C_MAXBALLINDEX
            If m_balls(i) IsNot Nothing Then
                m_balls(i).SetScalingMatrix(m_ballScale, m_ballScale, m_ballScale, m_balls(i).Model)
                m_balls(i).Render(dev)
            End If
        Next

        For Each pup As CPowerUp In m_activePowerUps
            pup.Render(dev)
        Next

        For i = m_hazards.Count - 1 To 0 Step -1
            m_hazards(i).m_obj.Render(dev)
        Next

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' RENDER BLOCKS
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim mtrl As New Material
        '''''''render blocks'''''''''''''''''''''''''''''
        For Each cell As CCell In m_matrix
            ' Black marks an indestructible cell, drawn with its own model under a white material.
            If cell.m_color = Color.Black Then
                mtrl.Ambient = Color.White
                mtrl.Diffuse = Color.White
                dev.Material = mtrl
                m_indestructibleBlock.m_Position = cell.m_position
                m_indestructibleBlock.Render(dev)
            Else
                mtrl.Ambient = cell.m_color
                mtrl.Diffuse = cell.m_color
                dev.Material = mtrl
                m_block.m_Position = cell.m_position
                m_block.Render(dev)
            End If
        Next
        ' The material is reset to white so later objects are not tinted by the last block colour.
        mtrl.Ambient = Color.White
        mtrl.Diffuse = Color.White
        dev.Material = mtrl

        g_ObjectManager.RenderObjects(dev)
        ' Lighting is turned off before the GUI is drawn.
        dev.RenderState.Lighting = False

        g_GUIManager.Render(dev)

    End Sub

#End Region

    Protected Overrides Sub Think()

        GetIdealState()

        If m_levelState <> m_idealLevelState Then

            Select Case m_idealLevelState
                Case ELevelState.GetReady
                    g_ObjectManager.PurgeTemporaryObjects()
                    g_ObjectManager.AddObject(New CPeanutGallery(False))
                    'attempt to insert blocks, if failure then interrupt
                    If FillBlocks(m_level) = False Then
                        g_Console.AddMessage("Unable to find breakout level: " & m_level.ToString, MFCore.EConsoleMessageType.Warning)
                        m_idealLevelState = ELevelState.PlayerFailed
                        ' Think recomputes the ideal state from the level state and the interrupt,
                        ' so both are set for it to end the game rather than ask for this level
                        ' again without end.
                        m_levelState = ELevelState.GetReady
                        m_interrupt = ELevelInterrupt.PlayerFailed
                        Think()
                        Exit Sub
                    End If
                    DialogGetReady()
                    ' 1.5 * 1.0 / 0.15 is 10 seconds of get-ready time.
                    m_eventTime = g_elapsedTime + 1.5 * 1.0 / 0.15
                Case ELevelState.Running
                    ' Running is also re-entered after each lost life, so SetupGame reruns and
                    ' ball 0 is relaunched every time.
                    SetupGame()
                    m_balls(0) = New CWatermelon()
                    ' The launch direction is mostly downward, plus up to 100 sideways before
                    ' normalizing. With m_ballSpeed 400 and +50 Y this gives about (0, 0.53,
                    ' -0.85) * 400.
                    m_balls(0).m_velocity = m_ballSpeed * New Vector3(0.0000003, 0, -0.2)
                    m_balls(0).m_velocity.Y += (100 - Random(0, 200)) 'UP TO -100 to 100 Y speed is added 
                    m_balls(0).m_velocity = m_ballSpeed * Vector3.Normalize(m_balls(0).m_velocity)
                Case ELevelState.PlayerKilled
                    DialogKilled()
                    m_paddle.DeathSound()
                    SpawnPaddleGibs(m_paddle.m_Position)
                    ' The displayed score is committed to the target score on death and on level
                    ' completion.
                    m_currentScore = m_targetScore
                    g_GUIManager(EControlName.Score) = m_currentScore
                    m_eventTime = g_elapsedTime + 5
                Case ELevelState.PlayerFailed
                    DialogFailed()
                    g_SoundManager.StopMP3()
                    g_ObjectManager.AddObject(New CGiantMessage("GAME OVER", 1.0, 3.0))
                    ' The game over screen lasts 11 seconds before LevelDone asks to play again.
                    m_eventTime = g_elapsedTime + 11
                Case ELevelState.PlayerSucceeded
                    g_player.m_recentAction = EPlayerRecentAction.VeryGood
                    For i As Integer = 0 To C_MAXBALLINDEX
                        m_balls(i) = Nothing
                    Next
                    m_currentScore = m_targetScore
                    g_GUIManager(EControlName.Score) = m_currentScore
                    g_ObjectManager.AddObject(New CGiantMessage("LEVEL COMPLETE", 1.0, 3.0))
                    m_eventTime = g_elapsedTime + 5
                Case ELevelState.LevelDone
                    ' The MessageBox is modal, so frame updates stop until it is answered.
                    If MessageBox.Show("Play again?", "Crates and Barrels", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        g_BaseForm.m_idealGameState = EGameState.InLevelLoad
                    Else
                        g_BaseForm.m_idealGameState = EGameState.InLobby
                    End If
                    m_levelState = ELevelState.LevelDone
                    Exit Sub
            End Select
            m_levelState = m_idealLevelState
        End If

        ' Held fire requests are cleared so a button held during a pause does not fire when input
        ' returns.
        If Not UserInputAllowed Then
            m_requestFireWeaponPrimary = False
            m_requestFireWeaponSecondary = False
        End If

        m_interrupt = ELevelInterrupt.None

    End Sub

    Protected Overrides Sub GetIdealState()

        Dim timeRemaining As Single = m_eventTime - g_elapsedTime

        m_idealLevelState = m_levelState
        'Processing pending level state events
        Select Case m_levelState
            Case ELevelState.GetReady
                If timeRemaining <= 0 Then m_idealLevelState = ELevelState.Running
            Case ELevelState.PlayerFailed
                If timeRemaining <= 0 Then
                    m_idealLevelState = ELevelState.LevelDone
                End If
            Case ELevelState.PlayerSucceeded
                ' The strict less-than means this transition waits one frame longer than the
                ' others at exactly zero.
                If timeRemaining < 0 Then
                    m_idealLevelState = ELevelState.GetReady
                    m_level += 1
                End If
            Case ELevelState.PlayerKilled
                If timeRemaining <= 0 Then
                    ' The life is charged when the 5-second death delay ends. The game ends only
                    ' when the count drops below zero, so 3 extra lives allow 4 balls lost in all.
                    m_playerExtraLives -= 1
                    If m_playerExtraLives < 0 Then
                        'loose the game
                        m_idealLevelState = ELevelState.PlayerFailed
                    Else
                        'loose a life
                        m_idealLevelState = ELevelState.Running
                    End If
                End If
        End Select

        'interrupts
        Select Case m_interrupt
            ' Interrupts are checked after the timed transitions and override them.
            Case ELevelInterrupt.StartGame
                m_idealLevelState = ELevelState.GetReady
            Case ELevelInterrupt.PlayerSucceeded
                m_idealLevelState = ELevelState.PlayerSucceeded
            Case ELevelInterrupt.PlayerFailed
                m_idealLevelState = ELevelState.PlayerFailed
            Case ELevelInterrupt.PlayerKilled
                m_idealLevelState = ELevelState.PlayerKilled
        End Select

    End Sub


    '******************************************
    ' EVENTS
    '******************************************
    Private Sub SpawnCrateGibs(ByVal pos As Vector3, ByVal col As Color)

        ' Eight gibs are spawned, indexing CCrate.m_gibModels 0 through 7, at speeds of 300 to
        ' C_MAXBALLSPEED and spin of 0.75 to 2.5.
        Dim vel As Vector3
        For i As Integer = 0 To 7
            Dim rotationAxis As Vector3 = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
            Dim rotSpeed As Single = Random(75, 250) / 100
            vel = CBurstVector.GetNextVectorNoNegZ() * Random(300, C_MAXBALLSPEED)
            Dim obj As New CGib(CCrate.m_gibModels(i), pos, vel, rotationAxis, rotSpeed, col)
            obj.SetScalingMatrix(m_block.ScalingMatrix)
            g_ObjectManager.AddObject(obj)
        Next
    End Sub

    Private Sub SpawnPaddleGibs(ByVal pos As Vector3)

        ' Five gibs are spawned, indexing CBarrel.m_gibModels 0 through 4.
        Dim vel As Vector3
        For i As Integer = 0 To 4
            Dim rotationAxis As Vector3 = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
            Dim rotSpeed As Single = Random(75, 250) / 100
            vel = CBurstVector.GetNextVector() * Random(300, C_MAXBALLSPEED)
            Dim obj As New CGib(CBarrel.m_gibModels(i), pos, vel, rotationAxis, rotSpeed)
            obj.SetScalingMatrix(m_paddle.ScalingMatrix)
            g_ObjectManager.AddObject(obj)
        Next

    End Sub

    '******************************************
    ' HANDLING USER INPUT
    '******************************************

    Friend Overrides Sub MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If Not UserInputAllowed Then Exit Sub

        GetWorldCoordinates(m_pickRayStart, e.X, e.Y, 0)
        Dim pointerY As Integer = m_pickRayStart.Y
        ' At normal scale the limit is 440. At scale 3.0 it is 440 - 22*1.5 = 407, so the wider
        ' paddle stays inside the walls.
        Dim limit As Integer = 440 - 22 * (m_paddleScale - C_NORMALPADDLESCALE)
        If pointerY < -limit Then pointerY = -limit
        If pointerY > limit Then pointerY = limit
        ' The paddle origin sits 34 units past the pointer at normal scale and 68 at scale 3.0,
        ' since the paddle grows from one end.
        m_paddle.m_Position.Y = pointerY + 34 * (m_paddleScale / C_NORMALPADDLESCALE)

    End Sub

    Friend Overrides Sub MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Not UserInputAllowed Then Exit Sub
        Select Case e.Button
            Case MouseButtons.Left
                ' Primary fire is not requested while secondary is held.
                If Not m_requestFireWeaponSecondary Then m_requestFireWeaponPrimary = True
        End Select
    End Sub

    Friend Overrides Sub MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Releases are honoured even when input is blocked, so a request never sticks on.
        If e.Button = Windows.Forms.MouseButtons.Left Then m_requestFireWeaponPrimary = False
        If e.Button = Windows.Forms.MouseButtons.Right Then m_requestFireWeaponSecondary = False
    End Sub

    '******************************************
    ' POWERUPS
    '******************************************
    Friend Overrides Sub GivePlayerPowerup(ByVal powerupType As EPowerUpType)

        'DEFAULT POWERUPS
        Select Case powerupType
            ' Every pickup is worth 500 points. A repeat pickup renews the 10-second timer without
            ' replaying the sound.
            Case EPowerUpType.BigPaddle
                If m_paddleScaleTarget <> C_MAXPADDLESCALE Then
                    m_paddleScaleTarget = C_MAXPADDLESCALE
                    g_SoundManager.PlayStaticSound("snd_stretch_pickup", 10, False, 0)
                End If
                m_paddleScaleExpireTime = g_elapsedTime + 10
            Case EPowerUpType.BigBalls
                If m_ballScaleTarget <> 3.5 Then
                    m_ballScaleTarget = 3.5
                    g_SoundManager.PlayStaticSound("snd_bigballs_pickup", 10, False, 0)
                End If
                m_ballScaleExpireTime = g_elapsedTime + 10
            Case EPowerUpType.MultipleBalls
                'CREATES NEW BALLS FROM ONE BALL
                Dim pos As Vector3
                Dim vel As Vector3
                Dim ii As Integer

                'find currently active ball to base the new ball on
                For ii = 0 To C_MAXBALLINDEX
                    If m_balls(ii) IsNot Nothing Then
                        pos = m_balls(ii).m_Position
                        vel = m_balls(ii).m_velocity
                        Exit For
                    End If
                Next

                'create new balls for all open slots not currently active
                For k As Integer = 0 To C_MAXBALLINDEX
                    If m_balls(k) Is Nothing Then
                        m_balls(k) = New CWatermelon()
                        m_balls(k).m_Position = pos
                        m_balls(k).m_velocity = vel
                        m_balls(k).m_velocity.Y += (100 - Random(0, 200)) 'UP TO -100 to 100 Y speed is added 
                        m_balls(k).m_velocity = m_ballSpeed * Vector3.Normalize(m_balls(k).m_velocity)
                    End If
                Next
            Case EPowerUpType.GunsAkimbo
                If Not m_weaponActive Then g_SoundManager.PlayStaticSound("snd_shotgun_activate", 10, False, 0)
                m_weaponActive = True
                m_weaponExpireTime = g_elapsedTime + 10
        End Select

        m_targetScore += 500

    End Sub

    Private Sub SmashCrate(ByVal index As Integer)


        'first spawn the breaking gibs
        SpawnCrateGibs(m_matrix(index).m_position, m_matrix(index).m_color)
        m_block.DeathSound()

        'update the destroyed instance counter
        m_blocksDestroyed += 1
        m_targetScore += 125
        'If all blocks are destroyed then exit with success
        If m_blocksDestroyed = m_blocksTotal Then SetInterrupt(ELevelInterrupt.PlayerSucceeded)
        'Remove the block
        m_matrix.RemoveAt(index)

        'when a brick is destroyed, the ball gets faster, as a punishement
        m_ballSpeed += 25
        If m_ballSpeed > C_MAXBALLSPEED Then m_ballSpeed = C_MAXBALLSPEED

    End Sub

#Region "DIALOG"
    Private Sub DialogFailed()

        Dim dialog As New CScriptedDialog
        Dim elapsedTime As Single = g_elapsedTime
        dialog.m_scripts.Add(New CScriptedDialog.Script(elapsedTime + 0.1, "snd_game_over", 10))
        dialog.m_scripts.Add(New CScriptedDialog.Script(elapsedTime + 1.5, "snd_breakout_end1", 10))
        g_ObjectManager.AddObject(dialog)
        g_SoundManager.PlayStaticSound("snd_vox_gameover", 10, False, 0)

    End Sub

    Private Sub DialogKilled()

        Dim dialog As New CScriptedDialog
        dialog.m_scripts.Add(New CScriptedDialog.Script(g_elapsedTime + 1.0, "snd_breakout_killed" & Random(1, 3), 10))
        g_ObjectManager.AddObject(dialog)

    End Sub

    Private Sub DialogGetReady()

        Dim dialog As New CScriptedDialog
        Dim elapsedTime As Single = g_elapsedTime
        dialog.m_scripts.Add(New CScriptedDialog.Script(elapsedTime + 0.5, "snd_breakout_start1", 10))
        dialog.m_scripts.Add(New CScriptedDialog.Script(elapsedTime + 1.4, "snd_breakout_start2", 10))
        g_ObjectManager.AddObject(dialog)
        g_SoundManager.PlayMP3("snd_breakout_theme1", False)

    End Sub

#End Region

End Class
