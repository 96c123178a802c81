' Describes one brush plane by three points, together with a texture name, U and V texture axes,
' scales, rotation, lightmap scale, smoothing groups and a displacement field. The point-taking
' constructors fill points and texture fields through Initialize. RotateUV, ReProjectUV and Move
' change the texture axes in place, and PlaneAsString writes the points as text.
' CFace.RealignTexture reads the axes, scales and offsets from here to compute vertex texture
' coordinates.
Imports Microsoft.DirectX

Public Class CFacet
  Public m_id As Integer
  ''' <summary>
  ''' Three points, indices 0 to 2, define the plane; their order decides the sign of the normal
  ''' built in ReProjectUV.
  ''' </summary>
  Public m_Points(2) As Microsoft.DirectX.Vector3
  Public m_TextureName As String = "blank"
  Public m_UAxis As CTextureUV
  Public m_VAxis As CTextureUV
  Public m_UScale, m_VScale, m_Rotation As Single
  Public m_lightMapScale, m_smoothingGroups As Integer

  Public m_displacement As CDisplacement   ' omg its not so scary after all.

  Public Function f_Clone() As CFacet
    Dim copy As New CFacet
    With copy
      .m_id = Me.m_id
      .m_Points(0) = Me.m_Points(0)
      .m_Points(1) = Me.m_Points(1)
      .m_Points(2) = Me.m_Points(2)
      .m_TextureName = Me.m_TextureName
      ' Axes are copied through f_Clone, so adjusting the copy's axes goes through separate
      ' objects.
      .m_UAxis = Me.m_UAxis.f_Clone
      .m_VAxis = Me.m_VAxis.f_Clone
      .m_UScale = Me.m_UScale
      .m_VScale = Me.m_VScale
      .m_Rotation = Me.m_Rotation
      .m_lightMapScale = Me.m_lightMapScale
      .m_smoothingGroups = Me.m_smoothingGroups
    End With
    Return copy
  End Function

  Public Sub New()

  End Sub

  Public Sub New(ByVal P1 As Vector, ByVal P2 As Vector, ByVal P3 As Vector, ByVal texname As String, ByVal Uaxis As CTextureUV, ByVal Vaxis As CTextureUV, ByVal Uscale As Single, ByVal Vscale As Single, ByVal rotation As Single)
    ' Converts the editor Vector type to Direct3D Vector3 before sharing the same setup as the
    ' other constructor.
    Initialize(P1.ToVector3, P2.ToVector3, P3.ToVector3, texname, Uaxis, Vaxis, Uscale, Vscale, rotation)
  End Sub

  Public Sub New(ByVal P1 As Microsoft.DirectX.Vector3, ByVal P2 As Microsoft.DirectX.Vector3, ByVal P3 As Microsoft.DirectX.Vector3, ByVal texname As String, ByVal Uaxis As CTextureUV, ByVal Vaxis As CTextureUV, ByVal Uscale As Single, ByVal Vscale As Single, ByVal rotation As Single)
    Initialize(P1, P2, P3, texname, Uaxis, Vaxis, Uscale, Vscale, rotation)
  End Sub

  Private Sub Initialize(ByVal P1 As Microsoft.DirectX.Vector3, ByVal P2 As Microsoft.DirectX.Vector3, ByVal P3 As Microsoft.DirectX.Vector3, ByVal texname As String, ByVal Uaxis As CTextureUV, ByVal Vaxis As CTextureUV, ByVal Uscale As Single, ByVal Vscale As Single, ByVal rotation As Single)
    m_Points(0) = P1
    m_Points(1) = P2
    m_Points(2) = P3
    m_TextureName = texname
    m_UAxis = Uaxis
    m_VAxis = Vaxis
    m_UScale = Uscale
    m_VScale = Vscale
    m_Rotation = rotation
  End Sub
  Public Function GetPoint(ByVal index As Integer) As Vector
    ' An index outside 0 to 2 returns a default Vector instead of throwing.
    If (index = 1 Or index = 2 Or index = 0) Then
      Return Vector.FromVector3(m_Points(index))
    Else
      Return New Vector()
    End If
  End Function
  Public ReadOnly Property UAxis() As Microsoft.DirectX.Vector3
    Get
      Return m_UAxis.m_axis
    End Get
  End Property

  Public ReadOnly Property VAxis() As Microsoft.DirectX.Vector3
    Get
      Return m_VAxis.m_axis
    End Get
  End Property

  Public Sub RotateUV(ByVal q As Microsoft.DirectX.Quaternion)
    ' Simply rotate the face's uv axis by whatever this quaternion says...
    Dim mat As Microsoft.DirectX.Matrix = Matrix.Transformation(New Vector3(0, 0, 0), Quaternion.Identity, New Vector3(1, 1, 1), New Vector3(0, 0, 0), q, Vector3.Empty)
    m_UAxis.m_axis = Vector3.TransformNormal(m_UAxis.m_axis, mat)
    m_VAxis.m_axis = Vector3.TransformNormal(m_VAxis.m_axis, mat)

  End Sub

  Public Sub ReProjectUV()
    ' We need to remove any direction parallel to the facet's normal
    ' from the u & v axis:
    Dim faceNormal As Microsoft.DirectX.Vector3
    Dim projection As Microsoft.DirectX.Vector3

    ' The normal is (P2 - P1) x (P0 - P1); reversing point order flips its sign, which is harmless
    ' here because only the axis component along the normal is removed.
    faceNormal = Vector3.Cross(Vector3.Subtract(m_Points(2), m_Points(1)), Vector3.Subtract(m_Points(0), m_Points(1)))
    faceNormal = Vector3.Normalize(faceNormal)

    ' Removes the component along the normal and renormalises: normal (0,0,1) and U axis (1,0,1)
    ' give projection (0,0,1) and new axis (1,0,0).
    projection = Vector3.Multiply(faceNormal, Vector3.Dot(m_UAxis.m_axis, faceNormal))
    m_UAxis.m_axis = Vector3.Normalize(Vector3.Subtract(m_UAxis.m_axis, projection))

    projection = Vector3.Multiply(faceNormal, Vector3.Dot(m_VAxis.m_axis, faceNormal))
    m_VAxis.m_axis = Vector3.Normalize(Vector3.Subtract(m_VAxis.m_axis, projection))
  End Sub


  Public Sub Move(ByVal vec As Vector3, ByVal moveTexture As Boolean)
    ' Should move the points
    Dim texw As Integer
    Dim texh As Integer
    ' Points always move; the texture axes move only when moveTexture is set and a material is
    ' found, using 128 by 128 when the material reports no positive size.
    Dim material As CMaterialLibraryEntry = CMediaLibrary.f_GetMaterial(m_TextureName)
    texw = 128
    texh = 128
    m_Points(0) = Vector3.Add(m_Points(0), vec)
    m_Points(1) = Vector3.Add(m_Points(1), vec)
    m_Points(2) = Vector3.Add(m_Points(2), vec)
    If material IsNot Nothing Then
      If moveTexture Then
        If (material.m_width > 0 And material.m_height > 0) Then
          texw = material.m_width
          texh = material.m_height
        End If
        m_UAxis.Move(vec, texw, m_UScale)
        m_VAxis.Move(vec, texh, m_VScale)
      End If
    End If
  End Sub


  Public ReadOnly Property PlaneAsString() As String
    Get
      ' Return text representation of all three vectors.
      Dim text As String
      ' Produces three groups like (x y z) separated by spaces, each coordinate formatted by
      ' UTILITY.FormattedString with 3 as its second argument.
      text = vecString(m_Points(0))
      text = text & " " & vecString(m_Points(1))
      text = text & " " & vecString(m_Points(2))

      Return text
    End Get
  End Property

  Private Function vecString(ByVal vec As Vector3) As String
    Dim sx, sy, sz As String
    sx = UTILITY.FormattedString(vec.X, 3)
    sy = UTILITY.FormattedString(vec.Y, 3)
    sz = UTILITY.FormattedString(vec.Z, 3)

    Return "(" & sx & " " & sy & " " & sz & ")"
  End Function

End Class
