''' <summary>
''' The parts of Breakout that set up its level, its blocks, a new ball and the power-ups.
''' </summary>
Partial Class CBreakout

    ''' <summary>
    ''' The paddle runs along this height, above the -440 line where balls are lost.
    ''' </summary>
    Const C_PADDLEZ As Single = -300
    ''' <summary>
    ''' The centre height of the top row of blocks, which leaves a gap under the top wall at 330.
    ''' </summary>
    Const C_TOPROWZ As Single = 250
    Const C_POWERUPFALLSPEED As Single = 150

    ''' <summary>
    ''' One string per row of 13 cells, top row first: a letter is a block of that colour, # an
    ''' indestructible block and . an empty cell.
    ''' </summary>
    Private Shared ReadOnly m_levels()() As String = { _
        New String() { _
            "RRRRRRRRRRRRR", _
            "OOOOOOOOOOOOO", _
            "YYYYYYYYYYYYY", _
            "GGGGGGGGGGGGG", _
            "BBBBBBBBBBBBB"}, _
        New String() { _
            "R.R.R.R.R.R.R", _
            ".O.O.O.O.O.O.", _
            "Y.Y.Y.Y.Y.Y.Y", _
            "##GGG###GGG##", _
            ".B.B.B.B.B.B.", _
            "P.P.P.P.P.P.P"}, _
        New String() { _
            "PPPPPPPPPPPPP", _
            "#RRRRR#RRRRR#", _
            "#OOOOO#OOOOO#", _
            "#YYYYY#YYYYY#", _
            "#GGGGG#GGGGG#", _
            "BBB###.###BBB"} _
    }

    Friend Overrides Function Startup(ByRef sError As String) As Boolean

        g_world = New CWorld()
        If g_world.LoadMap(m_fullLevelPath, sError) = False Then Return False

        ' The paddle is a barrel lying along Y: turned so the model's height runs toward -Y from
        ' its origin, it grows along Y when its Z scale grows.
        m_paddle = New CBarrel(CBarrel.EBarrelType.Plain)
        If m_paddle.m_BRemoveMe Then
            sError = "the paddle's barrel model could not be loaded"
            Return False
        End If
        m_paddle.SetModelRotationMatrix(Matrix.RotationX(Math.PI / 2), m_paddle.Model)
        m_paddle.SetScalingMatrix(C_NORMALPADDLESCALE, C_NORMALPADDLESCALE, m_paddleScale, m_paddle.Model)
        m_paddle.m_Position = New Vector3(0, 34, C_PADDLEZ)

        m_weapon = New CPropStatic(g_config.GetModelPath("mdl_shotgun"))
        If m_weapon.m_BRemoveMe Then
            sError = "the weapon model could not be loaded"
            Return False
        End If

        ' Blocks are crates stretched along Y to fill their 73 by 40 cells. The indestructible
        ' block is the same crate drawn untinted, so its box is the one m_block collides with.
        m_block = New CCrate(CCrate.ECrateType.basic)
        If m_block.m_BRemoveMe Then
            sError = "the block's crate model could not be loaded"
            Return False
        End If
        m_block.SetScalingMatrix(1.0, 1.8, 1.0, m_block.Model)
        m_indestructibleBlock = New CPropStatic(g_config.GetModelPath("mdl_crate"))
        If m_indestructibleBlock.m_BRemoveMe Then
            sError = "the indestructible block's model could not be loaded"
            Return False
        End If
        m_indestructibleBlock.SetScalingMatrix(m_block.ScalingMatrix)

        m_bonusLifeScore = CInt(g_config.GetSkillSetting("sk_breakout_bonuslife"))
        m_ballSpeed = C_NORMALBALLSPEED

        ' The camera looks along -X at the Y-Z plane with +Z up, so +Y is to the right.
        m_cameraPosition = New Vector3(1000, 0, 0)
        m_ViewMatrix = Matrix.LookAtRH(m_cameraPosition, New Vector3(0, 0, 0), New Vector3(0, 0, 1))
        OnResetDevice(g_Device)
        BuildCameraFrustum(m_ViewMatrix, m_mainViewProjection)

        Return True
    End Function

    ''' <summary>
    ''' Lays out the blocks of the given level (1 is the first). False, with no blocks, past the
    ''' last level.
    ''' </summary>
    Private Function FillBlocks(ByVal level As Integer) As Boolean

        If level < 1 OrElse level > m_levels.Length Then Return False

        m_matrix.Clear()
        m_blocksDestroyed = 0
        m_blocksTotal = 0
        Dim rows() As String = m_levels(level - 1)
        For row As Integer = 0 To rows.Length - 1
            For col As Integer = 0 To rows(row).Length - 1
                Dim blockColor As Color
                Select Case rows(row).Chars(col)
                    Case "R"c : blockColor = Color.Red
                    Case "O"c : blockColor = Color.Orange
                    Case "Y"c : blockColor = Color.Yellow
                    Case "G"c : blockColor = Color.LimeGreen
                    Case "B"c : blockColor = Color.DodgerBlue
                    Case "P"c : blockColor = Color.MediumPurple
                    Case "#"c : blockColor = Color.Black
                    Case Else : Continue For
                End Select
                Dim cell As New CCell
                cell.m_color = blockColor
                ' The 13 columns are centred on Y 0, 73 apart.
                cell.m_position = New Vector3(0, (col - (rows(row).Length - 1) / 2) * C_HSPACING, C_TOPROWZ - row * C_VSPACING)
                m_matrix.Add(cell)
                If blockColor <> Color.Black Then m_blocksTotal += 1
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Readies the field for a new ball: the ball speed and every power-up go back to normal, and
    ''' shots and falling power-ups are cleared. The caller launches ball 0.
    ''' </summary>
    Private Sub SetupGame()

        For i As Integer = 0 To C_MAXBALLINDEX
            m_balls(i) = Nothing
        Next
        m_ballSpeed = C_NORMALBALLSPEED
        m_ballScaleTarget = 1.25
        m_paddleScaleTarget = C_NORMALPADDLESCALE
        m_weaponActive = False
        m_bullets.Clear()
        m_activePowerUps.Clear()

    End Sub

    ''' <summary>
    ''' Drops one of the four power-ups from pos, never the kind dropped last.
    ''' </summary>
    Private Sub SpawnRandomPowerup(ByVal pos As Vector3)

        Dim kinds() As EPowerUpType = {EPowerUpType.BigPaddle, EPowerUpType.BigBalls, EPowerUpType.MultipleBalls, EPowerUpType.GunsAkimbo}
        Dim kind As Integer
        Do
            kind = Random(0, kinds.Length - 1)
        Loop While kinds(kind) = m_lastPowerupSpawned
        m_lastPowerupSpawned = kinds(kind)

        Dim pup As New CPowerUp(kinds(kind))
        pup.m_Position = New Vector3(0, pos.Y, pos.Z)
        pup.m_velocity = New Vector3(0, 0, -C_POWERUPFALLSPEED)
        m_activePowerUps.Add(pup)

    End Sub

End Class
