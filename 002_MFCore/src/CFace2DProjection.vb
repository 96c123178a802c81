' Holds a face outline projected into 2D, with a drawing path, raw points, pen colour, depth and
' centre. The two IsSame overloads compare raw point sets without regard to order or starting
' point.
Option Strict On

Public Class CFace2DProjection
  Public m_projectedPath As System.Drawing.Drawing2D.GraphicsPath
  Public m_rawpoints As New List(Of Microsoft.DirectX.Vector2)
  Public m_PenColor As System.Drawing.Color
  Public m_depth As Single
  Public m_center As Drawing.PointF

  Public Function IsSame(ByRef path As List(Of Microsoft.DirectX.Vector2)) As Boolean
    Dim pointsmatched As Integer

    ' For each of this projection's points, it looks for any point in path with exactly equal X
    ' and Y, with no tolerance; the square A,B,C,D against D,A,B,C matches four times and returns
    ' True.
    If path.Count = m_rawpoints.Count Then
      For rawIndex = 0 To m_rawpoints.Count - 1
        For pathIndex = 0 To m_rawpoints.Count - 1
          If (m_rawpoints(rawIndex).X = path(pathIndex).X) AndAlso (m_rawpoints(rawIndex).Y = path(pathIndex).Y) Then
            pointsmatched = pointsmatched + 1
            Exit For
          End If
        Next
      Next
      If pointsmatched = m_rawpoints.Count Then
        Return True
      End If
    End If
    Return False
  End Function

  Public Function IsSame(ByRef projection As CFace2DProjection) As Boolean
    ' Applies the same test to another projection's raw points.
    Dim path As List(Of Microsoft.DirectX.Vector2) = projection.m_rawpoints
    Dim pointsmatched As Integer
    If path.Count = m_rawpoints.Count Then
      For rawIndex = 0 To m_rawpoints.Count - 1
        For pathIndex = 0 To m_rawpoints.Count - 1
          If (m_rawpoints(rawIndex).X = path(pathIndex).X) AndAlso (m_rawpoints(rawIndex).Y = path(pathIndex).Y) Then
            pointsmatched = pointsmatched + 1
            Exit For
          End If
        Next
      Next
      If pointsmatched = m_rawpoints.Count Then
        Return True
      End If
    End If
    Return False
  End Function
End Class
