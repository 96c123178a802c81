' Holds one renderable polygon as textured vertices plus its normal, centre, bounds and selection
' state, and converts it into the other Direct3D vertex formats used for drawing. Texture names
' are stored once in a list shared by all faces, and each face keeps only an index into it.
' CalculateOrigin and CalculateBoundingRadius both read m_vertices, so they need rerunning after
' the vertices change. RealignTexture recomputes each vertex's texture coordinates from a CFacet's
' axes, scales and offsets and the material size, and writes the new name to both face and facet.
Option Strict On

Imports Microsoft.DirectX.Direct3D

Public Class CFace
  ''' <summary>
  ''' Shared by every CFace instance; the TextureName setter appends to it, and m_TextureNameIndex
  ''' points into it.
  ''' </summary>
  Public Shared m_textureNames As New List(Of String)

  Public m_iNumVertices As Integer  ' Should equal 3 or 4

  Public m_vertices() As CustomVertex.PositionTextured

  Public m_Normal As Microsoft.DirectX.Vector3
  Public m_Origin As Microsoft.DirectX.Vector3   ' Center point
  Private m_BoundBoxMin As Microsoft.DirectX.Vector3
  Private m_BoundBoxMax As Microsoft.DirectX.Vector3
  Public m_BoundingRadius As Single
  Public m_Color As Drawing.Color
  Public m_culled As Boolean

  Public Property TextureName() As String
    Get
      ' The getter resolves the index against the shared list, and the setter reuses an existing
      ' entry, so two faces set to the same name get the same index.
      Return m_textureNames(m_TextureNameIndex)
    End Get
    Set(ByVal value As String)
      ' Linear search; a new name is appended and gets index Count - 1, so the third distinct name
      ' ever set gets index 2.
      If m_textureNames.Contains(value) Then
        m_TextureNameIndex = m_textureNames.IndexOf(value)
      Else
        m_textureNames.Add(value)
        m_TextureNameIndex = m_textureNames.Count - 1
      End If
    End Set
  End Property
  Public m_TextureNameIndex As Integer
  Private m_bIsSelected As Boolean
  Private m_bIsPreSelected As Boolean

  Public m_startIndex As Integer
  Public m_displacementTexturedVerts() As CustomVertex.PositionTextured
  Public m_displacementNormalColoredVerts() As CustomVertex.PositionNormalColored
  Public m_displacementIndexes As List(Of Integer)
  Public m_isDisplacement As Boolean

  Public Property Selected() As Boolean
    Get
      Return m_bIsSelected
    End Get
    Set(ByVal value As Boolean)
      ' Setting Selected true clears PreSelected, and PreSelected does the reverse, so a true set
      ' through either property leaves at most one flag true; a false set touches only its own
      ' flag.
      If value = True Then
        m_bIsSelected = True
        m_bIsPreSelected = False
      Else
        m_bIsSelected = False
      End If
    End Set
  End Property

  Public Property PreSelected() As Boolean
    Get
      Return m_bIsPreSelected
    End Get
    Set(ByVal value As Boolean)
      If value = True Then
        m_bIsPreSelected = True
        m_bIsSelected = False
      Else
        m_bIsPreSelected = False
      End If
    End Set
  End Property

  Public Sub GetPositionNormalColoredVertices(ByVal color As Integer, ByRef vertices() As CustomVertex.PositionNormalColored)
    ' Each conversion resizes the caller's array to this face's vertex count and fills it fresh;
    ' every vertex gets the same face normal, so lighting is uniform across the face.
    ReDim vertices(m_vertices.Length - 1)
    Dim v As Integer

    For v = 0 To m_vertices.Length - 1
      vertices(v) = New CustomVertex.PositionNormalColored
      vertices(v).Position = m_vertices(v).Position
      vertices(v).Normal = m_Normal
      vertices(v).Color = color
    Next

  End Sub

  Public Sub GetPositionColoredTexturedVertices(ByVal color As Integer, ByRef vertices() As CustomVertex.PositionColoredTextured)
    ReDim vertices(m_vertices.Length - 1)
    Dim v As Integer

    For v = 0 To m_vertices.Length - 1
      vertices(v) = New CustomVertex.PositionColoredTextured
      vertices(v).Position = m_vertices(v).Position
      vertices(v).Tu = m_vertices(v).Tu
      vertices(v).Tv = m_vertices(v).Tv
      vertices(v).Color = color
    Next

  End Sub

  Public Sub GetPositionNormalTexturedVertices(ByRef vertices() As CustomVertex.PositionNormalTextured)
    ReDim vertices(m_vertices.Length - 1)
    Dim v As Integer

    For v = 0 To m_vertices.Length - 1
      vertices(v) = New CustomVertex.PositionNormalTextured
      vertices(v).Position = m_vertices(v).Position
      vertices(v).Tu = m_vertices(v).Tu
      vertices(v).Tv = m_vertices(v).Tv
      vertices(v).Normal = m_Normal
    Next

  End Sub

  Public Sub CalculateOrigin()
    Dim NumPoints As Integer
    Dim i As Integer
    Dim centre As Microsoft.DirectX.Vector3
    Dim curpos As Microsoft.DirectX.Vector3

    ' Origin are average of vertices
    centre = New Microsoft.DirectX.Vector3(0, 0, 0)
    ' Divides by the vertex count, so corners (0,0,0), (2,0,0), (2,2,0), (0,2,0) give origin
    ' (1,1,0), and an empty array gives NaN components from 0/0.
    NumPoints = m_vertices.Length
    For i = 0 To NumPoints - 1
      curpos = m_vertices(i).Position
      centre.X = centre.X + curpos.X
      centre.Y = centre.Y + curpos.Y
      centre.Z = centre.Z + curpos.Z
    Next
    centre.X = centre.X / NumPoints
    centre.Y = centre.Y / NumPoints
    centre.Z = centre.Z / NumPoints
    m_Origin = centre

  End Sub

  Public Sub CalculateBoundingRadius()
    Dim i As Integer
    ' Find the Axis Aligned Bounding Radius & Box
    m_BoundBoxMin = m_vertices(0).Position
    m_BoundBoxMax = m_vertices(0).Position
    ' The radius is half the box diagonal, taken about the box centre and not m_Origin; for the
    ' 2x2 square above the diagonal is about 2.83, giving a radius of about 1.41.
    For i = 0 To m_vertices.Length - 1
      If m_vertices(i).X < m_BoundBoxMin.X Then m_BoundBoxMin.X = m_vertices(i).X
      If m_vertices(i).Y < m_BoundBoxMin.Y Then m_BoundBoxMin.Y = m_vertices(i).Y
      If m_vertices(i).Z < m_BoundBoxMin.Z Then m_BoundBoxMin.Z = m_vertices(i).Z
      If m_vertices(i).X > m_BoundBoxMax.X Then m_BoundBoxMax.X = m_vertices(i).X
      If m_vertices(i).Y > m_BoundBoxMax.Y Then m_BoundBoxMax.Y = m_vertices(i).Y
      If m_vertices(i).Z > m_BoundBoxMax.Z Then m_BoundBoxMax.Z = m_vertices(i).Z
    Next
    ' Now we can represent that as a sphere:
    m_BoundingRadius = Microsoft.DirectX.Vector3.Subtract(m_BoundBoxMax, m_BoundBoxMin).Length / 2

  End Sub

  Public Sub RealignTexture(ByRef facet As CFacet, ByVal newTextureName As String)
    ' For each vertex in m_vertices(), realign the texture...

    Dim width As Single = 1
    Dim height As Single = 1
    ' Assigning through the property stores the name in the shared list before the facet receives
    ' the same name.
    TextureName = newTextureName
    facet.m_TextureName = newTextureName
    ' Width and height stay 1 when the material exists but reports a non-positive size; they
    ' become 128 only when no material is found.
    Dim material As CMaterialLibraryEntry = CMediaLibrary.f_GetMaterial(facet.m_TextureName)
    If material IsNot Nothing Then
      If (material.m_width > 0 And material.m_height > 0) Then
        width = material.m_width
        height = material.m_height
      End If
    Else
      width = 128
      height = 128
    End If
    For v = 0 To m_vertices.GetLength(0) - 1
      ' U is the position projected on the facet's U axis, divided by width times U scale, plus
      ' the offset in texture widths: a dot of 64, width 128, scale 0.25 and offset 32 give 64/32
      ' + 32/128 = 2.25.
      m_vertices(v).Tu = (Microsoft.DirectX.Vector3.Dot(m_vertices(v).Position, facet.UAxis) / (width * facet.m_UScale)) + facet.m_UAxis.m_offset / width
      m_vertices(v).Tv = (Microsoft.DirectX.Vector3.Dot(m_vertices(v).Position, facet.VAxis) / (height * facet.m_VScale)) + facet.m_VAxis.m_offset / height
    Next
  End Sub
End Class
