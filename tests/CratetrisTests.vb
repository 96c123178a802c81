''' <summary>
''' Cratetris as the program runs it: started from its level, driven frame by frame through
''' OnFrameUpdate with the keys the window forwards, with the program's config and the placeholder
''' media that start.sh writes from it. The pieces to come are chosen through m_nextTetrad.
''' </summary>
Public Class CratetrisTests
    Inherits GameTests

    Private Const C_SPACING As Integer = 60

    Private ReadOnly m_game As CCratetris

    Public Sub New()
        ' Cratetris, "normal game", as MainForm makes it on Start Game!
        m_game = New CCratetris(CBaseGame.m_games(4).m_details(0))
        Start(m_game)
    End Sub

    '---------------------------------------------------------------------
    ' helpers
    '---------------------------------------------------------------------
    Private Function Cells() As IList
        Return GetField(Of IList)("m_matrix")
    End Function

    Private Shared Function CellField(ByVal cell As Object, ByVal name As String) As Object
        Return FieldOf(cell.GetType(), name).GetValue(cell)
    End Function

    ''' <summary>
    ''' Puts a settled crate on the board at column y and row z.
    ''' </summary>
    Private Sub AddCell(ByVal y As Integer, ByVal z As Integer)
        Dim cellType As Type = GetType(CCratetris).GetNestedType("CCell", BindingFlags.NonPublic)
        Dim cell As Object = Activator.CreateInstance(cellType, True)
        FieldOf(cellType, "m_position").SetValue(cell, New Vector3(0, y, z))
        FieldOf(cellType, "m_floor").SetValue(cell, z)
        FieldOf(cellType, "m_color").SetValue(cell, Color.Gray)
        Cells().Add(cell)
    End Sub

    Private Function Active() As CTetrad
        Return GetField(Of CTetrad)("m_activeTetrad")
    End Function

    ''' <summary>
    ''' Makes shape the piece that comes after the active one.
    ''' </summary>
    Private Sub NextShape(ByVal shape As CTetrad.ETetradShape)
        SetField("m_nextTetrad", New CTetrad(shape, New Vector3(0, -620, 170)))
    End Sub

    Private Sub Press(ByVal key As Keys, Optional ByVal times As Integer = 1)
        For i As Integer = 1 To times
            m_game.OnKeyDown(New KeyEventArgs(key))
            Frame()
            m_game.OnKeyUp(New KeyEventArgs(key))
        Next
    End Sub

    Private Function SortedPositions(ByVal t As CTetrad) As String()
        Return (From p In t.Positions Order By p.Y, p.Z Select CInt(p.Y) & "," & CInt(p.Z)).ToArray()
    End Function

    '---------------------------------------------------------------------
    ' tests
    '---------------------------------------------------------------------
    <Fact>
    Public Sub FiveSquaresDroppedSideBySideClearTheBottomTwoRows()
        ' The first piece and the four after it are squares (O), which spawn over columns -30 and
        ' 30; the sixth is an I.
        SetField("m_activeTetrad", New CTetrad(CTetrad.ETetradShape.O, New Vector3(0, -C_SPACING / 2, 10 * C_SPACING - C_SPACING / 2)))
        NextShape(CTetrad.ETetradShape.O)
        StartRound()

        ' Left four, left two, stay, right two, right four: the squares fill columns -270 to 270.
        Dim moves() As Integer = {-4, -2, 0, 2, 4}
        For i As Integer = 0 To 4
            If moves(i) < 0 Then Press(Keys.Left, -moves(i))
            If moves(i) > 0 Then Press(Keys.D, moves(i))
            Assert.Equal(-270 + i * 2 * C_SPACING, CInt(Active().Left))
            NextShape(If(i < 4, CTetrad.ETetradShape.O, CTetrad.ETetradShape.I))
            Press(Keys.Space)
            If i < 4 Then
                Assert.Equal(4 * (i + 1), Cells().Count)
                Assert.Equal(10 * (i + 1), GetField(Of Integer)("m_targetScore"))
            End If
        Next

        ' Both rows were full: every crate is gone, 300 points for two rows on top of the four
        ' placements, and two lines counted.
        Assert.Equal(0, Cells().Count)
        Assert.Equal(4 * 10 + 300, GetField(Of Integer)("m_targetScore"))
        Assert.Equal(2, GetField(Of Integer)("m_completedLines"))
        Assert.Equal(CTetrad.ETetradShape.I, Active().Shape)
        Assert.Equal(ELevelState.Running, m_game.LevelState)

        ' The displayed score counts up to the target.
        For i As Integer = 1 To 400
            Frame()
        Next
        Assert.Equal(340, GetField(Of Integer)("m_currentScore"))
    End Sub

    <Fact>
    Public Sub ARotationThatOverlapsACrateAfterItsWallKickIsUndone()
        SetField("m_activeTetrad", New CTetrad(CTetrad.ETetradShape.I, New Vector3(0, -C_SPACING / 2, 10 * C_SPACING - C_SPACING / 2)))
        StartRound()
        Press(Keys.A, 4)
        Assert.Equal(-270, CInt(Active().Left))
        Dim before() As String = SortedPositions(Active())
        Dim row As Integer = CInt(Active().Bottom) + C_SPACING

        ' Lying flat at the left wall the I would stick out one column, so it is pushed right to
        ' columns -270 to -90 of its second row, where a crate waits.
        AddCell(-90, row)
        Press(Keys.W)
        Assert.Equal(before, SortedPositions(Active()))

        ' Without the crate the same rotation is taken, kick included.
        Cells().Clear()
        Press(Keys.Up)
        Assert.Equal({"-270," & row, "-210," & row, "-150," & row, "-90," & row}, SortedPositions(Active()))
    End Sub

    <Fact>
    Public Sub ASquareThatCannotSpawnEndsTheGame()
        SetField("m_activeTetrad", New CTetrad(CTetrad.ETetradShape.O, New Vector3(0, -C_SPACING / 2, 10 * C_SPACING - C_SPACING / 2)))
        NextShape(CTetrad.ETetradShape.O)
        StartRound()

        ' Ten squares dropped where they spawn fill the middle two columns to the top row; the
        ' eleventh has no room.
        For i As Integer = 1 To 10
            Assert.Equal(ELevelState.Running, m_game.LevelState)
            NextShape(CTetrad.ETetradShape.O)
            Press(Keys.Space)
        Next
        Assert.Equal(40, Cells().Count)
        Assert.Null(Active())
        Frame()
        Assert.Equal(ELevelState.PlayerFailed, m_game.LevelState)
    End Sub

    <Fact>
    Public Sub GravityQuickensWithEachLineCountAndNeverSlowsDown()
        Dim expected As New Dictionary(Of Integer, Single)
        For lines As Integer = 1 To 35
            Select Case lines
                Case Is <= 4 : expected(lines) = 1.0F
                Case Is <= 9 : expected(lines) = 0.75F
                Case Is <= 19 : expected(lines) = 0.5F
                Case Is <= 25 : expected(lines) = 0.3F
                Case Is <= 30 : expected(lines) = 0.22F
                Case Else : expected(lines) = 0.16F
            End Select
        Next

        ' One row at a time: nine crates on the bottom row and an upright I in the last column.
        For lines As Integer = 1 To 35
            Cells().Clear()
            For y As Integer = -270 To 210 Step C_SPACING
                AddCell(y, -570)
            Next
            SetField("m_activeTetrad", New CTetrad(CTetrad.ETetradShape.I, New Vector3(0, 270, -570)))
            CallPrivate("AddActiveTetradToMatrix")
            Assert.Equal(lines, GetField(Of Integer)("m_completedLines"))
            Assert.Equal(expected(lines), GetField(Of Single)("m_tickInterval"))
        Next
    End Sub

    <Fact>
    Public Sub CratesStillFallingAfterAClearBlockThePieceAndSettleOnTheirRowsWhenItLocks()
        StartRound()
        ' A full bottom row but for the last column, with a crate on top of its first column.
        For y As Integer = -270 To 210 Step C_SPACING
            AddCell(y, -570)
        Next
        AddCell(-270, -510)
        SetField("m_activeTetrad", New CTetrad(CTetrad.ETetradShape.I, New Vector3(0, 270, -570)))
        CallPrivate("AddActiveTetradToMatrix")

        ' The row is cleared; the crate above it and the rest of the I fall one row, a fifth of a
        ' second at a time.
        Assert.Equal(4, Cells().Count)
        Frame()
        Frame()
        Dim falling As Single = CType(CellField(Cells()(0), "m_position"), Vector3).Z
        Assert.True(falling < -510 AndAlso falling > -570)

        ' The row the crate falls to is taken: a square beside it cannot move onto it.
        SetField("m_activeTetrad", New CTetrad(CTetrad.ETetradShape.O, New Vector3(0, -210, -570)))
        Press(Keys.Left)
        Assert.Equal(-210, CInt(Active().Left))

        ' A piece locking now leaves every crate on a row.
        SetField("m_activeTetrad", New CTetrad(CTetrad.ETetradShape.O, New Vector3(0, -150, -570)))
        CallPrivate("AddActiveTetradToMatrix")
        Assert.Equal(8, Cells().Count)
        For Each cell As Object In Cells()
            Dim z As Single = CType(CellField(cell, "m_position"), Vector3).Z
            Assert.Equal(0.0F, (z + 570) Mod C_SPACING)
        Next
    End Sub

End Class
