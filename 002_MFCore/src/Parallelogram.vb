''' <summary>
''' Represents a four-cornered shape in screen coordinates, built from an integer rectangle and then
''' free to be rotated about its centre. Height and width give the extent of its bounding box,
''' Points gives a closed outline for drawing, and Centroid averages the corners. Rotate captures
''' the centroid once, then turns each corner in place through a by-reference helper. The stored
''' corners are therefore changed rather than copied.
''' </summary>
Public Structure Parallelogram
    Public m_UL As PointF
    Public m_UR As PointF
    Public m_LL As PointF
    Public m_LR As PointF

#Region "Publics"
    Public ReadOnly Property height() As Single
        Get
            Return Math.Max(m_LL.Y, m_LR.Y) - Math.Min(m_UL.Y, m_UR.Y)
        End Get
    End Property

    Public ReadOnly Property width() As Single
        Get
            Return Math.Max(m_UR.X, m_LR.X) - Math.Min(m_UL.X, m_LL.X)
        End Get
    End Property

    ''' <summary>
    ''' Five entries in order upper-left, upper-right, lower-right, lower-left, then upper-left
    ''' again, so a polyline through them closes.
    ''' </summary>
    Public ReadOnly Property Points() As PointF()
        Get
            Dim arrPoints(4) As PointF
            arrPoints(0) = m_UL
            arrPoints(1) = m_UR
            arrPoints(2) = m_LR
            arrPoints(3) = m_LL
            arrPoints(4) = m_UL  '//Dupe of upperleft
            Return arrPoints
        End Get
    End Property

    ReadOnly Property Centroid() As PointF
        Get
            'Returns the avg of al four points--kinda silly
            Dim x, y As Single

            x = (m_UL.X + m_UR.X + m_LL.X + m_LR.X) / 4.0!
            y = (m_UL.Y + m_UR.Y + m_LL.Y + m_LR.Y) / 4.0!

            Return New PointF(x, y)
        End Get
    End Property

    Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        m_UL = New Point(x, y)
        m_LL = New Point(x, y + height)
        m_UR = New Point(x + width, y)
        m_LR = New Point(x + width, y + height)
    End Sub

    ''' <summary>
    ''' Comparisons are strict. For a rectangle at 0,0 of size 10 by 5, point 5,2 is inside, while
    ''' 0,2 on the edge is not.
    ''' </summary>
    Public Function Contains(ByVal x As Integer, ByVal y As Integer) As Boolean
        If x > m_LL.X And x < m_UR.X Then
            If y < m_LR.Y And y > m_UR.Y Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Sub Rotate(ByVal angRadians As Single)
        Dim ctr As PointF
        ctr = Me.Centroid
        RotatePoint(angRadians, ctr, m_UL)
        RotatePoint(angRadians, ctr, m_UR)
        RotatePoint(angRadians, ctr, m_LR)
        RotatePoint(angRadians, ctr, m_LL)
    End Sub

    ''' <summary>
    ''' Standard 2D rotation about cent. An angle of pi over 2 moves a corner at relative 1,0 to
    ''' relative 0,1.
    ''' </summary>
    Private Sub RotatePoint(ByVal ang As Single, ByVal cent As PointF, ByRef pt As PointF)
        Dim relX, relY As Single
        relX = pt.X - cent.X
        relY = pt.Y - cent.Y
        pt.X = CSng(cent.X + Math.Cos(ang) * relX - Math.Sin(ang) * relY)
        pt.Y = CSng(cent.Y + Math.Sin(ang) * relX + Math.Cos(ang) * relY)
    End Sub
#End Region
End Structure
