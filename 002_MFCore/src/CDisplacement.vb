Public Class CDisplacement

  Private m_power As Integer
  Public Property Power() As Integer
    Get
      Return m_power
    End Get
    Set(ByVal value As Integer)
      ' Powers outside 2 to 4 are silently ignored, leaving m_power and all arrays unchanged.
      If (value >= 2) And (value <= 4) Then
        Dim cellsPerSide As Integer = CInt(2 ^ value)    ' upper bound 2^n, so 2^n + 1 points where n is power in Radiant
        ' ReDim without Preserve discards existing data. Power 3 gives cellsPerSide 8, so 9x9 points
        ' here and 8x16 triangle tags below, two per grid cell.
        ReDim m_normals(cellsPerSide, cellsPerSide)
        ReDim m_distances(cellsPerSide, cellsPerSide)
        ReDim m_offsets(cellsPerSide, cellsPerSide)
        ReDim m_offset_normals(cellsPerSide, cellsPerSide)
        ReDim m_alphas(cellsPerSide, cellsPerSide)
        ReDim m_triangleTags(cellsPerSide - 1, cellsPerSide * 2 - 1)  ' how exactly triangles are split when making AAAABBBB textures - usually 1.
        ' AAAABBBBAAAABBBB etc.
        m_power = value
      End If
    End Set
  End Property
  Public m_startPosition As Vector
  Public m_flags As Integer
  Public m_elevation As Single
  Public m_subdiv As Boolean
  Public m_normals(,) As Vector
  Public m_distances(,) As Single
  Public m_offsets(,) As Vector
  Public m_offset_normals(,) As Vector
  Public m_alphas(,) As Single
  Public m_triangleTags(,) As Byte

  Public m_allowedVerts(9) As Integer

End Class
