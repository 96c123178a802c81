' Models one falling tetromino as four crates on a 60-unit grid, where Y is horizontal and Z is
' vertical. The constructor lays out the crates from a per-shape offset table. Rotate and the Move
' methods then shift individual crate positions, while Left, Right, Bottom, Positions and Center
' read those same positions back for the caller's placement checks. Rendering tints all four
' crates with the shape's colour and spins them together about Center, using a heading that
' OnFrameUpdate advances every frame. Neither rotation nor movement tests for collisions, so the
' caller must check the resulting positions itself.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports MFCore

''' <summary>
''' Tetromino piece built from exactly four crates; everything it knows about its place on the board
''' is stored in those crates' positions.
''' </summary>
Public Class CTetrad
    Inherits CInteractingObject
    ''' <summary>
    ''' Grid step in world units: every layout offset, rotation delta and move is a multiple of this
    ''' value.
    ''' </summary>
    Private Const C_SPACING As Integer = 60
    ''' <summary>
    ''' Always holds four crates, indexes 0 to 3, all created in the constructor; the bound-finding
    ''' loops and Render index them without null checks.
    ''' </summary>
    Private m_crates(3) As CCrate
    ''' <summary>
    ''' Selects both the layout table used by the constructor and Rotate and the tint used by Render
    ''' and Color.
    ''' </summary>
    Private m_shape As ETetradShape
    ''' <summary>
    ''' Rotation state that picks which delta set Rotate applies next; it starts at Down, and S and
    ''' Z only ever alternate between Down and Right.
    ''' </summary>
    Private m_facing As EFacingDirection
    ''' <summary>
    ''' Shared so other code can align its grid to the same step the pieces move by.
    ''' </summary>
    Public Shared ReadOnly Property Spacing As Integer
        Get
            Return C_SPACING
        End Get
    End Property
    Public ReadOnly Property Shape As ETetradShape
        Get
            Return m_shape
        End Get
    End Property
    ''' <summary>
    ''' Same shape-to-colour mapping that Render hard-codes into its material.
    ''' </summary>
    Public ReadOnly Property Color As Color
        Get
            Select Case m_shape
                Case ETetradShape.I
                    Return Color.LightBlue
                Case ETetradShape.J
                    Return Color.Blue
                Case ETetradShape.L
                    Return Color.Orange
                Case ETetradShape.O
                    Return Color.Yellow
                Case ETetradShape.S
                    Return Color.Green
                Case ETetradShape.T
                    Return Color.Purple
                Case ETetradShape.Z
                    Return Color.Red
            End Select
        End Get
    End Property
    Public ReadOnly Property Left As Single
        Get
            Dim retVal As Single = Single.MaxValue
            For i As Integer = 0 To 3
                If m_crates(i).m_Position.Y < retVal Then
                    retVal = m_crates(i).m_Position.Y
                End If
            Next
            Return retVal
        End Get
    End Property
    Public ReadOnly Property Right As Single
        Get
            Dim retVal As Single = Single.MinValue
            For i As Integer = 0 To 3
                If m_crates(i).m_Position.Y > retVal Then
                    retVal = m_crates(i).m_Position.Y
                End If
            Next
            Return retVal
        End Get
    End Property
    ''' <summary>
    ''' Lowest crate Z; the vertical axis is Z, so this is the piece's bottom row.
    ''' </summary>
    Public ReadOnly Property Bottom As Single
        Get
            Dim retVal As Single = Single.MaxValue
            For i As Integer = 0 To 3
                If m_crates(i).m_Position.Z < retVal Then
                    retVal = m_crates(i).m_Position.Z
                End If
            Next
            Return retVal
        End Get
    End Property
    ''' <summary>
    ''' Returns a fresh array of the four crate positions, so reassigning its elements does not move
    ''' the crates.
    ''' </summary>
    Public ReadOnly Property Positions As Vector3()
        Get
            Dim retVal As Vector3() = New Vector3(3) {}
            For i As Integer = 0 To 3
                retVal(i) = m_crates(i).m_Position
            Next
            Return retVal
        End Get
    End Property
    ''' <summary>
    ''' Mean of the four crates in Y and Z only; X stays 0. Render uses this as the pivot for the
    ''' spinning heading.
    ''' </summary>
    Public ReadOnly Property Center As Vector3
        Get
            Dim retVal As New Vector3(0F, 0F, 0F)
            For i As Integer = 0 To 3
                retVal.Y += m_crates(i).m_Position.Y
                retVal.Z += m_crates(i).m_Position.Z
            Next
            retVal.Y *= 1 / 4.0F
            retVal.Z *= 1 / 4.0F
            Return retVal
        End Get
    End Property
    ''' <summary>
    ''' Picks the shape at random from My.Globals.Random(0, 6), which is cast to ETetradShape; the
    ''' seven enum members have the values 0 to 6.
    ''' </summary>
    Public Sub New(ByVal position As Vector3)
        Me.New(CType(My.Globals.Random(0, 6), ETetradShape), position)
    End Sub
    ''' <summary>
    ''' Places the four crates at offsets from position according to the shape, with index order
    ''' fixed per shape because Rotate's delta tables move each index by a specific amount.
    ''' </summary>
    Public Sub New(ByVal shape As ETetradShape, ByVal position As Vector3)
        m_shape = shape
        Me.m_bodyType = EBodyType.FRAGILE
        m_crates(0) = New CCrate(CCrate.ECrateType.basic)
        m_crates(1) = New CCrate(CCrate.ECrateType.basic)
        m_crates(2) = New CCrate(CCrate.ECrateType.basic)
        m_crates(3) = New CCrate(CCrate.ECrateType.basic)
        ' Initial state is Down, so Rotate's Down case is the first one applied to a fresh piece.
        m_facing = EFacingDirection.Down
        ' position is the bottom-left reference cell for most shapes; T puts its stem there with
        ' the bar one row above, spanning -60 to +60 in Y.
        Select Case shape
            Case ETetradShape.I
                m_crates(0).m_Position = position + New Vector3(0, 0, 3 * C_SPACING)
                m_crates(1).m_Position = position + New Vector3(0, 0, 2 * C_SPACING)
                m_crates(2).m_Position = position + New Vector3(0, 0, C_SPACING)
                m_crates(3).m_Position = position + New Vector3(0, 0, 0)
            Case ETetradShape.J
                m_crates(0).m_Position = position + New Vector3(0, C_SPACING, 2 * C_SPACING)
                m_crates(1).m_Position = position + New Vector3(0, 0, 0)
                m_crates(2).m_Position = position + New Vector3(0, 0, C_SPACING)
                m_crates(3).m_Position = position + New Vector3(0, 0, 2 * C_SPACING)
            Case ETetradShape.L
                m_crates(0).m_Position = position + New Vector3(0, C_SPACING, 0)
                m_crates(1).m_Position = position + New Vector3(0, 0, 0)
                m_crates(2).m_Position = position + New Vector3(0, 0, C_SPACING)
                m_crates(3).m_Position = position + New Vector3(0, 0, 2 * C_SPACING)
            Case ETetradShape.O
                m_crates(0).m_Position = position + New Vector3(0, C_SPACING, C_SPACING)
                m_crates(1).m_Position = position + New Vector3(0, C_SPACING, 0)
                m_crates(2).m_Position = position + New Vector3(0, 0, 0)
                m_crates(3).m_Position = position + New Vector3(0, 0, C_SPACING)
            Case ETetradShape.S
                m_crates(0).m_Position = position + New Vector3(0, C_SPACING, C_SPACING)
                m_crates(1).m_Position = position + New Vector3(0, 0, C_SPACING)
                m_crates(2).m_Position = position + New Vector3(0, 0, 2 * C_SPACING)
                m_crates(3).m_Position = position + New Vector3(0, C_SPACING, 0)
            Case ETetradShape.T
                m_crates(0).m_Position = position + New Vector3(0, 0, C_SPACING)
                m_crates(1).m_Position = position + New Vector3(0, -C_SPACING, C_SPACING)
                m_crates(2).m_Position = position + New Vector3(0, C_SPACING, C_SPACING)
                m_crates(3).m_Position = position + New Vector3(0, 0, 0)
            Case ETetradShape.Z
                m_crates(0).m_Position = position + New Vector3(0, C_SPACING, C_SPACING)
                m_crates(1).m_Position = position + New Vector3(0, 0, C_SPACING)
                m_crates(2).m_Position = position + New Vector3(0, C_SPACING, 2 * C_SPACING)
                m_crates(3).m_Position = position + New Vector3(0, 0, 0)
        End Select
        SetNextThink(1F)
    End Sub
    ''' <summary>
    ''' Turns the piece to its next orientation by adding per-crate deltas to the current positions,
    ''' so the result depends on where the crates are now. For J, L and T, the four delta sets of a
    ''' shape cancel out, so four calls restore the original layout. I, S and Z toggle between two
    ''' layouts, so two calls restore them. Nothing here checks bounds or overlaps.
    ''' </summary>
    Public Sub Rotate()
        Select Case Me.m_shape
            Case ETetradShape.I
                ' For I, the Down and Up deltas are identical and are the negation of Right and
                ' Left, so the piece only flips between vertical and horizontal.
                Select Case m_facing
                    Case EFacingDirection.Right
                        m_crates(0).m_Position.Y += C_SPACING
                        m_crates(0).m_Position.Z += C_SPACING * 2
                        m_crates(1).m_Position.Z += C_SPACING
                        m_crates(2).m_Position.Y += -C_SPACING
                        m_crates(3).m_Position.Y += -C_SPACING * 2
                        m_crates(3).m_Position.Z += -C_SPACING
                        m_facing = EFacingDirection.Down
                    Case EFacingDirection.Down
                        m_crates(0).m_Position.Y += -C_SPACING
                        m_crates(0).m_Position.Z += -C_SPACING * 2
                        m_crates(1).m_Position.Z += -C_SPACING
                        m_crates(2).m_Position.Y += C_SPACING
                        m_crates(3).m_Position.Y += C_SPACING * 2
                        m_crates(3).m_Position.Z += C_SPACING
                        m_facing = EFacingDirection.Left
                    Case EFacingDirection.Left
                        m_crates(0).m_Position.Y += C_SPACING
                        m_crates(0).m_Position.Z += C_SPACING * 2
                        m_crates(1).m_Position.Z += C_SPACING
                        m_crates(2).m_Position.Y += -C_SPACING
                        m_crates(3).m_Position.Y += -C_SPACING * 2
                        m_crates(3).m_Position.Z += -C_SPACING
                        m_facing = EFacingDirection.Up
                    Case EFacingDirection.Up
                        m_crates(0).m_Position.Y += -C_SPACING
                        m_crates(0).m_Position.Z += -C_SPACING * 2
                        m_crates(1).m_Position.Z += -C_SPACING
                        m_crates(2).m_Position.Y += C_SPACING
                        m_crates(3).m_Position.Y += C_SPACING * 2
                        m_crates(3).m_Position.Z += C_SPACING
                        m_facing = EFacingDirection.Right
                End Select
            ' J from its start (crates at (60,120), (0,0), (0,60), (0,120)): the Down case moves
            ' them to (120,0), (0,60), (60,60) and (120,60), a row with one crate hanging below
            ' the right end.
            Case ETetradShape.J
                Select Case m_facing
                    Case EFacingDirection.Right
                        m_crates(0).m_Position.Y += C_SPACING
                        m_crates(0).m_Position.Z += C_SPACING
                        m_crates(1).m_Position.Y += -C_SPACING * 2
                        m_crates(2).m_Position.Y += -C_SPACING
                        m_crates(2).m_Position.Z += C_SPACING
                        m_crates(3).m_Position.Z += C_SPACING * 2
                        m_facing = EFacingDirection.Down
                    ' Facing advances Down, Left, Up, Right and back to Down; the J, L and T
                    ' tables follow this same cycle.
                    Case EFacingDirection.Down
                        m_crates(0).m_Position.Y += C_SPACING
                        m_crates(0).m_Position.Z += -C_SPACING * 2
                        m_crates(1).m_Position.Z += C_SPACING
                        m_crates(2).m_Position.Y += C_SPACING
                        m_crates(3).m_Position.Y += C_SPACING * 2
                        m_crates(3).m_Position.Z += -C_SPACING
                        m_facing = EFacingDirection.Left
                    Case EFacingDirection.Left
                        m_crates(0).m_Position.Y += -C_SPACING * 2
                        m_crates(1).m_Position.Y += C_SPACING
                        m_crates(1).m_Position.Z += -C_SPACING
                        m_crates(3).m_Position.Y += -C_SPACING
                        m_crates(3).m_Position.Z += C_SPACING
                        m_facing = EFacingDirection.Up
                    Case EFacingDirection.Up
                        m_crates(0).m_Position.Z += C_SPACING
                        m_crates(1).m_Position.Y += C_SPACING
                        m_crates(2).m_Position.Z += -C_SPACING
                        m_crates(3).m_Position.Y += -C_SPACING
                        m_crates(3).m_Position.Z += -C_SPACING * 2
                        m_facing = EFacingDirection.Right
                End Select
            Case ETetradShape.L
                Select Case m_facing
                    Case EFacingDirection.Right
                        m_crates(0).m_Position.Z += -C_SPACING
                        m_crates(1).m_Position.Y += -C_SPACING
                        m_crates(2).m_Position.Z += C_SPACING
                        m_crates(3).m_Position.Y += C_SPACING
                        m_crates(3).m_Position.Z += C_SPACING * 2
                        m_facing = EFacingDirection.Down
                    Case EFacingDirection.Down
                        m_crates(0).m_Position.Y += -C_SPACING * 2
                        m_crates(1).m_Position.Y += -C_SPACING
                        m_crates(1).m_Position.Z += C_SPACING
                        m_crates(3).m_Position.Y += C_SPACING
                        m_crates(3).m_Position.Z += -C_SPACING
                        m_facing = EFacingDirection.Left
                    Case EFacingDirection.Left
                        m_crates(0).m_Position.Y += C_SPACING
                        m_crates(0).m_Position.Z += C_SPACING * 2
                        m_crates(1).m_Position.Y += C_SPACING * 2
                        m_crates(1).m_Position.Z += C_SPACING
                        m_crates(2).m_Position.Y += C_SPACING
                        m_crates(3).m_Position.Z += -C_SPACING
                        m_facing = EFacingDirection.Up
                    Case EFacingDirection.Up
                        m_crates(0).m_Position.Y += C_SPACING
                        m_crates(0).m_Position.Z += -C_SPACING
                        m_crates(1).m_Position.Z += -C_SPACING * 2
                        m_crates(2).m_Position.Y += -C_SPACING
                        m_crates(2).m_Position.Z += -C_SPACING
                        m_crates(3).m_Position.Y += -C_SPACING * 2
                        m_facing = EFacingDirection.Right
                End Select
            ' O is symmetric under rotation, so its crates and facing are left untouched.
            Case ETetradShape.O
            ' S has only two distinct orientations; Down's deltas are the exact negation of
            ' Right's, so the piece flips back and forth.
            Case ETetradShape.S
                Select Case m_facing
                    Case EFacingDirection.Right
                        m_crates(1).m_Position.Y += -C_SPACING
                        m_crates(1).m_Position.Z += C_SPACING
                        m_crates(2).m_Position.Z += C_SPACING * 2
                        m_crates(3).m_Position.Y += -C_SPACING
                        m_crates(3).m_Position.Z += -C_SPACING
                        m_facing = EFacingDirection.Down
                    Case EFacingDirection.Down
                        m_crates(1).m_Position.Y += C_SPACING
                        m_crates(1).m_Position.Z += -C_SPACING
                        m_crates(2).m_Position.Z += -C_SPACING * 2
                        m_crates(3).m_Position.Y += C_SPACING
                        m_crates(3).m_Position.Z += C_SPACING
                        m_facing = EFacingDirection.Right
                End Select
            Case ETetradShape.T
                Select Case m_facing
                    Case EFacingDirection.Right
                        m_crates(1).m_Position.Y += -C_SPACING
                        m_crates(1).m_Position.Z += C_SPACING
                        m_crates(2).m_Position.Y += C_SPACING
                        m_crates(2).m_Position.Z += -C_SPACING
                        m_crates(3).m_Position.Y += -C_SPACING
                        m_crates(3).m_Position.Z += -C_SPACING
                        m_facing = EFacingDirection.Down
                    Case EFacingDirection.Down
                        m_crates(0).m_Position.Y += C_SPACING
                        m_crates(1).m_Position.Y += C_SPACING * 2
                        m_crates(1).m_Position.Z += C_SPACING
                        m_crates(2).m_Position.Z += -C_SPACING
                        m_crates(3).m_Position.Z += C_SPACING
                        m_facing = EFacingDirection.Left
                    Case EFacingDirection.Left
                        m_crates(0).m_Position.Y += -C_SPACING
                        m_crates(1).m_Position.Z += -C_SPACING
                        m_crates(2).m_Position.Y += -C_SPACING * 2
                        m_crates(2).m_Position.Z += C_SPACING
                        m_crates(3).m_Position.Z += C_SPACING
                        m_facing = EFacingDirection.Up
                    Case EFacingDirection.Up
                        m_crates(1).m_Position.Y += -C_SPACING
                        m_crates(1).m_Position.Z += -C_SPACING
                        m_crates(2).m_Position.Y += C_SPACING
                        m_crates(2).m_Position.Z += C_SPACING
                        m_crates(3).m_Position.Y += C_SPACING
                        m_crates(3).m_Position.Z += -C_SPACING
                        m_facing = EFacingDirection.Right
                End Select
            ' Z works like S: two orientations whose deltas negate each other.
            Case ETetradShape.Z
                Select Case m_facing
                    Case EFacingDirection.Right
                        m_crates(1).m_Position.Y += -C_SPACING
                        m_crates(1).m_Position.Z += C_SPACING
                        m_crates(2).m_Position.Y += C_SPACING
                        m_crates(2).m_Position.Z += C_SPACING
                        m_crates(3).m_Position.Y += -C_SPACING * 2
                        m_facing = EFacingDirection.Down
                    Case EFacingDirection.Down
                        m_crates(1).m_Position.Y += C_SPACING
                        m_crates(1).m_Position.Z += -C_SPACING
                        m_crates(2).m_Position.Y += -C_SPACING
                        m_crates(2).m_Position.Z += -C_SPACING
                        m_crates(3).m_Position.Y += C_SPACING * 2
                        m_facing = EFacingDirection.Right
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Required overrides from CInteractingObject; the piece reacts to neither destruction nor
    ''' collisions.
    ''' </summary>
    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
    End Sub
    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3, ByVal objectType As ECollidedObjectType)
    End Sub
    ''' <summary>
    ''' Returns the first non-null crate's model; since the constructor fills all four slots, this
    ''' is crate 0's model after construction.
    ''' </summary>
    Public Overrides ReadOnly Property Model As CModel
        Get
            If m_crates(0) IsNot Nothing Then
                Return m_crates(0).Model
            ElseIf m_crates(1) IsNot Nothing Then
                Return m_crates(1).Model
            ElseIf m_crates(2) IsNot Nothing Then
                Return m_crates(2).Model
            ElseIf m_crates(3) IsNot Nothing Then
                Return m_crates(3).Model
            End If
            Return Nothing
        End Get
    End Property
    Public Overrides Sub OnCreateDevice(ByRef device As Device)
    End Sub
    Public Overrides Sub OnDestroyDevice()
    End Sub
    Public Overrides Sub OnLostDevice()
    End Sub
    Public Overrides Sub OnResetDevice(ByRef device As Device)
    End Sub
    ''' <summary>
    ''' Draws all four crates with one material tinted by shape, then resets the material to white
    ''' so later draws are not tinted.
    ''' </summary>
    Public Overrides Sub Render(ByRef device As Device)
        Dim mat As New Material
        Select Case m_shape
            Case ETetradShape.I
                mat.Ambient = Color.LightBlue
                mat.Diffuse = Color.LightBlue
            Case ETetradShape.J
                mat.Ambient = Color.Blue
                mat.Diffuse = Color.Blue
            Case ETetradShape.L
                mat.Ambient = Color.Orange
                mat.Diffuse = Color.Orange
            Case ETetradShape.O
                mat.Ambient = Color.Yellow
                mat.Diffuse = Color.Yellow
            Case ETetradShape.S
                mat.Ambient = Color.Green
                mat.Diffuse = Color.Green
            Case ETetradShape.T
                mat.Ambient = Color.Purple
                mat.Diffuse = Color.Purple
            Case ETetradShape.Z
                mat.Ambient = Color.Red
                mat.Diffuse = Color.Red
        End Select
        ' Set once before the loop because every crate in the piece shares the same colour.
        device.Material = mat
        For i As Integer = 0 To 3
            Dim crate As CCrate = m_crates(i)
            ' Row-vector order, applied left to right: scale and orient the crate model, move it
            ' so Center is the origin, spin it by the piece heading, then move it back. The four
            ' crates therefore turn together about the piece's centre, not each about its own.
            device.Transform.World = _
               crate.ScalingMatrix * _
               crate.ModelRotationMatrix * _
               Matrix.Translation(crate.m_Position - Me.Center) * _
               Matrix.RotationQuaternion(Me.HeadingQuaternion) * _
               Matrix.Translation(Me.Center)
            crate.Model.Render(device, True)
        Next
        ' Restores the device material after the crates are drawn.
        mat.Ambient = Color.White
        mat.Diffuse = Color.White
        device.Material = mat
    End Sub
    ''' <summary>
    ''' Always returns False and ignores the attacker, type and amount; the piece takes no damage
    ''' here.
    ''' </summary>
    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Shifts every crate one grid step toward lower Y. There is no wall or overlap check, so the
    ''' caller must test Left or Positions and call MoveRight to undo.
    ''' </summary>
    Public Sub MoveLeft()
        For i As Integer = 0 To 3
            m_crates(i).m_Position.Y -= C_SPACING
            ' Snaps Y to a whole number through CInt so repeated float moves do not drift off the
            ' grid.
            m_crates(i).m_Position.Y = CInt(m_crates(i).m_Position.Y)
        Next
    End Sub
    Public Sub MoveRight()
        For i As Integer = 0 To 3
            m_crates(i).m_Position.Y += C_SPACING
            m_crates(i).m_Position.Y = CInt(m_crates(i).m_Position.Y)
        Next
    End Sub
    ''' <summary>
    ''' Drops every crate one step in Z; MoveUp is its exact inverse for undoing a move that turns
    ''' out to collide.
    ''' </summary>
    Public Sub MoveDown()
        For i As Integer = 0 To 3
            m_crates(i).m_Position.Z -= C_SPACING
            m_crates(i).m_Position.Z = CInt(m_crates(i).m_Position.Z)
        Next
    End Sub
    Public Sub MoveUp()
        For i As Integer = 0 To 3
            m_crates(i).m_Position.Z += C_SPACING
            m_crates(i).m_Position.Z = CInt(m_crates(i).m_Position.Z)
        Next
    End Sub
    ''' <summary>
    ''' Advances the spin angle by speed times frame delta time, so the spin depends on elapsed time
    ''' rather than frame rate.
    ''' </summary>
    Public Overrides Sub OnFrameUpdate()
        m_rotationAngle += m_rotationSpeed * My.Globals.g_deltaTime
        ' Builds the heading from the same angle about three axes at different rates (1, 0.38 and
        ' 0.17), so the tumble does not repeat after one Z turn; Render reads it through
        ' HeadingQuaternion.
        m_HeadingQuaternion = Quaternion.RotationAxis(New Vector3(0, 0, 1), m_rotationAngle) * _
                                    Quaternion.RotationAxis(New Vector3(1, 0, 0), 0.38F * m_rotationAngle) * _
                                    Quaternion.RotationAxis(New Vector3(0, 1, 0), 0.17F * m_rotationAngle)
    End Sub
    ''' <summary>
    ''' Private because only Rotate reads it; the names label the four delta tables rather than
    ''' describe a screen direction.
    ''' </summary>
    Private Enum EFacingDirection
        Right
        Down
        Left
        Up
    End Enum
    ''' <summary>
    ''' The numeric values 0 to 6 matter because the random constructor casts an integer directly to
    ''' this enum.
    ''' </summary>
    Public Enum ETetradShape
        I
        J
        L
        O
        S
        T
        Z
    End Enum
End Class
