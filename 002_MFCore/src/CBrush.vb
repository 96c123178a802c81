' Models one convex solid for a level editor: each facet contributes a plane through three points,
' and BuildBrushFaces turns those planes into polygon faces, bounds, an origin and outlines for
' the three 2D views. m_Facets is what editing changes and m_Faces is rebuilt from it, so face i
' pairs with facet i after every successful build. Stretch, Move, Scale, Rotate and Clip change
' the facet points and then call BuildBrushFaces again. Selection set on the brush is passed down
' to every face. Ray tracing and the point test read the built faces.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class CBrush

    ''' <summary>
    ''' Copied into each new face and used as the pen colour of each 2D outline, so a change shows
    ''' only after the next build.
    ''' </summary>
    Public m_Color As Color
    ''' <summary>
    ''' Setting the brush selected forces this flag off, and the PreSelected setter does nothing
    ''' while the brush is selected.
    ''' </summary>
    Private m_bIsSelected As Boolean
    Private m_bIsPreSelected As Boolean
    ''' <summary>
    ''' Written by BuildBrushFaces from the brush corners and read by f_WouldMoveExceedWorld, so it
    ''' reflects the last successful build.
    ''' </summary>
    Private m_BoundBoxMin As Vector3
    Private m_BoundBoxMax As Vector3
    Private m_BoundingRadius As Single
    ''' <summary>
    ''' A bit mask: SetFlag ORs bits in, ClearFlag masks them out, and the default property tests
    ''' them.
    ''' </summary>
    Private m_flags As EBrushFlags
    ''' <summary>
    ''' The defining data: each facet's three points give a plane, and the face list is derived from
    ''' these after each change.
    ''' </summary>
    Public m_Facets As List(Of CFacet)
    Public m_key As Integer
    ''' <summary>
    ''' Starts as an empty array, so loops over the faces run zero times until the first successful
    ''' BuildBrushFaces.
    ''' </summary>
    Public m_Faces() As CFace
    ''' <summary>
    ''' The mean of the distinct brush corners, set by BuildBrushFaces and used as the pivot by
    ''' Scale and Rotate.
    ''' </summary>
    Public m_Origin As Vector3
    ''' <summary>
    ''' Outlines for the front, side and top views, cleared and refilled by Build2DProjections.
    ''' </summary>
    Public m_front2DPaths As List(Of CFace2DProjection)
    Public m_side2DPaths As List(Of CFace2DProjection)
    Public m_top2DPaths As List(Of CFace2DProjection)
    Public m_editor As CEditor
    Public m_isDisplacement As Boolean

    ''' <summary>
    ''' Starts with no facets and no faces; AddFacet followed by BuildBrushFaces is needed before
    ''' the brush has geometry.
    ''' </summary>
    Public Sub New()
        m_Facets = New List(Of CFacet)
        m_Faces = New CFace() {}
        m_front2DPaths = New List(Of CFace2DProjection)
        m_side2DPaths = New List(Of CFace2DProjection)
        m_top2DPaths = New List(Of CFace2DProjection)
        m_editor = New CEditor
    End Sub

    Public Sub SetFlag(ByVal flag As EBrushFlags)
        m_flags = m_flags Or flag
    End Sub

    Public Sub ClearFlag(ByVal flag As EBrushFlags)
        m_flags = m_flags And Not flag
    End Sub

    ''' <summary>
    ''' As the default property, brush(flag) reads this. With a mask of several bits it is True when
    ''' any one of them is set.
    ''' </summary>
    Default Public ReadOnly Property FlagSet(ByVal flag As EBrushFlags) As Boolean
        Get
            If (m_flags And flag) > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The getter gives the name shared by every facet, or "" when the names differ or there are no
    ''' facets; names "a", "a", "b" give "".
    ''' </summary>
    Public Property TextureName() As String
        Get
            If m_Facets.Count > 0 Then
                Dim name As String = m_Facets(0).m_TextureName
                Dim index As Integer
                For index = 1 To m_Facets.Count - 1
                    If m_Facets(index).m_TextureName <> name Then
                        Return ""
                    End If
                Next
                Return name
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            ' Reads m_Faces at each facet index, so it expects a built brush whose face array
            ' matches the facet list.
            Dim index As Integer
            For index = 0 To m_Facets.Count - 1
                m_Faces(index).RealignTexture(m_Facets(index), value)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Distinct names in first-seen facet order, compared with the default case-sensitive string
    ''' equality.
    ''' </summary>
    Public ReadOnly Property AllTextureNames() As List(Of String)
        Get
            Dim names As New List(Of String)
            Dim facet As CFacet
            For Each facet In m_Facets
                If Not names.Contains(facet.m_TextureName) Then
                    names.Add(facet.m_TextureName)
                End If
            Next
            Return names
        End Get
    End Property

    Public ReadOnly Property BoundBoxMin() As Vector3
        Get
            Return m_BoundBoxMin
        End Get
    End Property

    Public ReadOnly Property BoundBoxMax() As Vector3
        Get
            Return m_BoundBoxMax
        End Get
    End Property

    Public ReadOnly Property BoundingRadius() As Single
        Get
            Return m_BoundingRadius
        End Get
    End Property

    ''' <summary>
    ''' The setter cascades to every face and also clears preselection on the brush and its faces,
    ''' so a selected brush never shows a hover state.
    ''' </summary>
    Public Property Selected() As Boolean
        Get
            Return m_bIsSelected
        End Get
        Set(ByVal value As Boolean)
            m_bIsSelected = value
            m_bIsPreSelected = False
            Dim index As Integer
            For index = 0 To m_Faces.Length - 1
                m_Faces(index).PreSelected = False
                m_Faces(index).Selected = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Ignored while the brush is selected; otherwise the hover state is copied to every face.
    ''' </summary>
    Public Property PreSelected() As Boolean
        Get
            Return m_bIsPreSelected
        End Get
        Set(ByVal value As Boolean)
            If m_bIsSelected Then
                Return
            End If
            m_bIsPreSelected = value
            Dim index As Integer
            For index = 0 To m_Faces.Length - 1
                m_Faces(index).PreSelected = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Clears only the per-face selection; the brush's own selected flag is left as it is.
    ''' </summary>
    Public Sub ClearSelectedFaces()
        Dim index As Integer
        For index = 0 To m_Faces.Length - 1
            m_Faces(index).Selected = False
        Next
    End Sub

    ''' <summary>
    ''' Only appends the facet; the faces, bounds and outlines stay stale until BuildBrushFaces
    ''' runs.
    ''' </summary>
    Public Sub AddFacet(ByVal Facet As CFacet)
        m_Facets.Add(Facet)
    End Sub

    ''' <summary>
    ''' VB ReDim takes an upper bound, so size n gives n + 1 entries, and the old contents are
    ''' dropped. A negative size leaves the array alone.
    ''' </summary>
    Private Sub SetFaceArraySize(ByVal size As Integer)
        If size >= 0 Then
            ReDim m_Faces(size)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the faces from the facet planes. Every three planes meet in a corner; a corner
    ''' inside all planes (within 0.01) belongs to the face of each of its three planes, and each
    ''' face's corners are put in order around it. Face i belongs to facet i, and its normal points
    ''' into the solid. bReProjectUV first lays each facet's texture axes into its plane;
    ''' bBuild2DProjections refreshes the outlines of the 2D views. When a facet gets no face of
    ''' its own, sError says so, False comes back and the old faces stay.
    ''' </summary>
    Public Function BuildBrushFaces(ByRef sError As String, ByVal bReProjectUV As Boolean, ByVal bBuild2DProjections As Boolean) As Boolean
        Dim count As Integer = m_Facets.Count
        ' Fewer than four planes cannot enclose a volume, so the corner search is not attempted.
        If count < 4 Then
            sError = "A brush needs at least four sides."
            Return False
        End If

        Dim normals(count - 1) As Vector3
        Dim distances(count - 1) As Single
        Dim corners(count - 1) As List(Of Vector3)
        Dim i, j, k, m As Integer
        For i = 0 To count - 1
            Dim points() As Vector3 = m_Facets(i).m_Points
            ' The same point order as in CFacet.ReProjectUV, which gives the inward side.
            normals(i) = Vector3.Normalize(Vector3.Cross(Vector3.Subtract(points(2), points(1)), Vector3.Subtract(points(0), points(1))))
            ' With a unit normal the plane is N . X = D; point 1 is the vertex shared by both edge
            ' vectors in the cross product.
            distances(i) = Vector3.Dot(normals(i), points(1))
            corners(i) = New List(Of Vector3)
        Next

        Dim det As Single
        Dim corner As Vector3
        Dim inside As Boolean
        ' i < j < k visits each unordered triple of planes once; six facets give 6*5*4/6 = 20
        ' triples.
        For i = 0 To count - 3
            For j = i + 1 To count - 2
                For k = j + 1 To count - 1
                    ' Cramer's rule on the three plane equations N . P = D.
                    det = determinant(New Single() {normals(i).X, normals(i).Y, normals(i).Z}, New Single() {normals(j).X, normals(j).Y, normals(j).Z}, New Single() {normals(k).X, normals(k).Y, normals(k).Z})
                    ' A near-zero determinant means two of the planes are parallel or all three
                    ' share a line, so they meet in no single corner.
                    If Math.Abs(det) < 0.0001F Then
                        Continue For
                    End If
                    ' Each coordinate replaces one column with the distances. Planes with normals
                    ' (1,0,0), (0,1,0), (0,0,1) and distances 1, 2, 3 give det 1 and X = 1, Y = 2,
                    ' Z = 3.
                    corner.X = determinant(New Single() {distances(i), normals(i).Y, normals(i).Z}, New Single() {distances(j), normals(j).Y, normals(j).Z}, New Single() {distances(k), normals(k).Y, normals(k).Z}) / det
                    corner.Y = determinant(New Single() {normals(i).X, distances(i), normals(i).Z}, New Single() {normals(j).X, distances(j), normals(j).Z}, New Single() {normals(k).X, distances(k), normals(k).Z}) / det
                    corner.Z = determinant(New Single() {normals(i).X, normals(i).Y, distances(i)}, New Single() {normals(j).X, normals(j).Y, distances(j)}, New Single() {normals(k).X, normals(k).Y, distances(k)}) / det

                    ' Inward normals make interior points satisfy N . P >= D; the 0.01 slack keeps
                    ' corners that lie on a plane despite rounding, while corners cut off by
                    ' another plane are dropped.
                    inside = True
                    For m = 0 To count - 1
                        If Vector3.Dot(normals(m), corner) < distances(m) - 0.01F Then
                            inside = False
                            Exit For
                        End If
                    Next
                    ' AddCorner removes duplicates, so a point where four or more planes meet,
                    ' such as a pyramid apex, is listed once per face and not once per triple.
                    If inside Then
                        AddCorner(corners(i), corner)
                        AddCorner(corners(j), corner)
                        AddCorner(corners(k), corner)
                    End If
                Next
            Next
        Next

        ' New faces collect in this local array, and m_Faces is replaced only after every facet
        ' has passed the area check.
        Dim faces(count - 1) As CFace
        ' Distinct corners of the whole brush, used for the bounds and the origin.
        Dim brushCorners As New List(Of Vector3)
        Dim v As Integer
        For i = 0 To count - 1
            ' Fewer than three corners means the plane only touches the solid at an edge or point,
            ' or misses it; the side number shown counts from 1.
            If corners(i).Count < 3 Then
                sError = "Side " & (i + 1) & " of the brush has no area."
                Return False
            End If
            Dim ordered() As Vector3 = f_OrderCorners(corners(i), normals(i))
            Dim face As New CFace
            face.m_iNumVertices = ordered.Length
            ReDim face.m_vertices(ordered.Length - 1)
            For v = 0 To ordered.Length - 1
                face.m_vertices(v).Position = ordered(v)
                AddCorner(brushCorners, ordered(v))
            Next
            face.m_Normal = normals(i)
            face.m_Color = m_Color
            face.CalculateOrigin()
            face.CalculateBoundingRadius()
            ' The texture axes must be reprojected before RealignTexture reads them for this face.
            If bReProjectUV Then
                m_Facets(i).ReProjectUV()
            End If
            face.RealignTexture(m_Facets(i), m_Facets(i).m_TextureName)
            faces(i) = face
        Next

        ' Passing count - 1 as the upper bound gives exactly count entries.
        SetFaceArraySize(count - 1)
        For i = 0 To count - 1
            m_Faces(i) = faces(i)
        Next

        ' Seeded from a real corner rather than from extreme values; the list cannot be empty
        ' because every face added at least three corners.
        m_BoundBoxMin = brushCorners(0)
        m_BoundBoxMax = brushCorners(0)
        For Each corner In brushCorners
            m_BoundBoxMin.X = Math.Min(m_BoundBoxMin.X, corner.X)
            m_BoundBoxMin.Y = Math.Min(m_BoundBoxMin.Y, corner.Y)
            m_BoundBoxMin.Z = Math.Min(m_BoundBoxMin.Z, corner.Z)
            m_BoundBoxMax.X = Math.Max(m_BoundBoxMax.X, corner.X)
            m_BoundBoxMax.Y = Math.Max(m_BoundBoxMax.Y, corner.Y)
            m_BoundBoxMax.Z = Math.Max(m_BoundBoxMax.Z, corner.Z)
        Next
        ' This is the mean of the corners, not the box centre: a square pyramid with base 0..2 and
        ' apex (1,1,2) gives origin (1,1,0.4) while the box centre is (1,1,1).
        m_Origin = f_CalculateOrigin(brushCorners)
        ' Half the box diagonal, so a 2 x 2 x 2 box gives sqrt(12)/2, about 1.73.
        m_BoundingRadius = Vector3.Subtract(m_BoundBoxMax, m_BoundBoxMin).Length / 2

        If bBuild2DProjections Then
            Build2DProjections()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds the point unless one within 0.01 of it is already listed.
    ''' </summary>
    Private Sub AddCorner(ByVal list As List(Of Vector3), ByVal point As Vector3)
        ' A linear scan per insert; the 0.01 tolerance matches the inside test in BuildBrushFaces.
        For Each listed As Vector3 In list
            If Vector3.Subtract(listed, point).Length < 0.01F Then
                Exit Sub
            End If
        Next
        list.Add(point)
    End Sub

    ''' <summary>
    ''' Sorts a convex face's corners by their angle about its centre, turning counter-clockwise
    ''' about the normal, so that a triangle fan from the first corner covers the face.
    ''' </summary>
    Private Function f_OrderCorners(ByVal corners As List(Of Vector3), ByVal normal As Vector3) As Vector3()
        ' The u axis points from the centre to the first corner, and w = normal x u lies in the
        ' face plane at right angles to it, so the two dot products are 2D coordinates in the
        ' face.
        Dim center As Vector3 = f_CalculateOrigin(corners)
        Dim uAxis As Vector3 = Vector3.Normalize(Vector3.Subtract(corners(0), center))
        Dim wAxis As Vector3 = Vector3.Cross(normal, uAxis)
        Dim ordered() As Vector3 = corners.ToArray
        Dim angles(ordered.Length - 1) As Double
        Dim index As Integer
        Dim offset As Vector3
        For index = 0 To ordered.Length - 1
            offset = Vector3.Subtract(ordered(index), center)
            ' Atan2 gives angles in -pi..pi with the first corner at 0. Sorting by angle works
            ' because a face cut from planes is convex and its centre is inside it.
            angles(index) = Math.Atan2(Vector3.Dot(offset, wAxis), Vector3.Dot(offset, uAxis))
        Next
        ' Sorts the angle keys and moves the corner array with them.
        Array.Sort(angles, ordered)
        Return ordered
    End Function

    ''' <summary>
    ''' Drags the brush in one 2D view: on each axis the handle moves, every facet point p becomes
    ''' (to - o) / (from - o) * (p - o) + o around the anchor vecOrigin. For example o = 0, from =
    ''' 10, to = 20 maps p = 5 to 10. Points on the anchor stay put, and points exactly at vecFrom
    ''' snap to vecTo. In Rhombus mode, points on the dragged edge slide along the other view axis
    ''' by the drag delta, which shears the brush, while the rest are scaled.
    ''' </summary>
    Public Function Stretch(ByVal view As EViewType, ByVal stretchDirection As EHotNodeLocation, ByVal mode As E2DTweakMode, ByVal vecOrigin As Vector3, ByVal vecFrom As Vector3, ByVal vecTo As Vector3) As Boolean
        Dim facet As CFacet
        Dim pointIndex As Integer
        Dim facetIndex As Integer
        Dim ErrorMessage As String

        For facetIndex = 0 To m_Facets.Count - 1
            facet = m_Facets(facetIndex)
            For pointIndex = 0 To 2
                Select Case stretchDirection
                    ' Top and bottom handles move the view's vertical axis: Y in the top view and
                    ' Z in the front and side views, as in Build2DProjections.
                    Case EHotNodeLocation.top, EHotNodeLocation.bottom
                        Select Case view
                            Case EViewType.Top
                                If mode = E2DTweakMode.Rhombus Then
                                    If facet.m_Points(pointIndex).Y <> vecOrigin.Y Then
                                        If facet.m_Points(pointIndex).Y = vecFrom.Y Then
                                            facet.m_Points(pointIndex).X += (vecTo.X - vecFrom.X)
                                        Else
                                            facet.m_Points(pointIndex).Y = (vecTo.Y - vecOrigin.Y) / (vecFrom.Y - vecOrigin.Y) * (facet.m_Points(pointIndex).Y - vecOrigin.Y) + vecOrigin.Y
                                        End If
                                    End If
                                ElseIf facet.m_Points(pointIndex).Y <> vecOrigin.Y Then
                                    If facet.m_Points(pointIndex).Y = vecFrom.Y Then
                                        facet.m_Points(pointIndex).Y = vecTo.Y
                                    Else
                                        facet.m_Points(pointIndex).Y = (vecTo.Y - vecOrigin.Y) / (vecFrom.Y - vecOrigin.Y) * (facet.m_Points(pointIndex).Y - vecOrigin.Y) + vecOrigin.Y
                                    End If
                                End If
                            Case EViewType.Front
                                If mode = E2DTweakMode.Rhombus Then
                                    If facet.m_Points(pointIndex).Z <> vecOrigin.Z Then
                                        If facet.m_Points(pointIndex).Z = vecFrom.Z Then
                                            facet.m_Points(pointIndex).X += (vecTo.X - vecFrom.X)
                                        Else
                                            facet.m_Points(pointIndex).Z = (vecTo.Z - vecOrigin.Z) / (vecFrom.Z - vecOrigin.Z) * (facet.m_Points(pointIndex).Z - vecOrigin.Z) + vecOrigin.Z
                                        End If
                                    End If
                                ElseIf facet.m_Points(pointIndex).Z <> vecOrigin.Z Then
                                    If facet.m_Points(pointIndex).Z = vecFrom.Z Then
                                        facet.m_Points(pointIndex).Z = vecTo.Z
                                    Else
                                        facet.m_Points(pointIndex).Z = (vecTo.Z - vecOrigin.Z) / (vecFrom.Z - vecOrigin.Z) * (facet.m_Points(pointIndex).Z - vecOrigin.Z) + vecOrigin.Z
                                    End If
                                End If
                            Case EViewType.Side
                                If mode = E2DTweakMode.Rhombus Then
                                    If facet.m_Points(pointIndex).Z <> vecOrigin.Z Then
                                        If facet.m_Points(pointIndex).Z = vecFrom.Z Then
                                            facet.m_Points(pointIndex).Y += (vecTo.Y - vecFrom.Y)
                                        Else
                                            facet.m_Points(pointIndex).Z = (vecTo.Z - vecOrigin.Z) / (vecFrom.Z - vecOrigin.Z) * (facet.m_Points(pointIndex).Z - vecOrigin.Z) + vecOrigin.Z
                                        End If
                                    End If
                                ElseIf facet.m_Points(pointIndex).Z <> vecOrigin.Z Then
                                    If facet.m_Points(pointIndex).Z = vecFrom.Z Then
                                        facet.m_Points(pointIndex).Z = vecTo.Z
                                    Else
                                        facet.m_Points(pointIndex).Z = (vecTo.Z - vecOrigin.Z) / (vecFrom.Z - vecOrigin.Z) * (facet.m_Points(pointIndex).Z - vecOrigin.Z) + vecOrigin.Z
                                    End If
                                End If
                        End Select
                    ' Left and right handles move the horizontal axis: X in the top and front
                    ' views and Y in the side view.
                    Case EHotNodeLocation.left, EHotNodeLocation.right
                        Select Case view
                            Case EViewType.Top
                                If mode = E2DTweakMode.Rhombus Then
                                    If facet.m_Points(pointIndex).X <> vecOrigin.X Then
                                        If facet.m_Points(pointIndex).X = vecFrom.X Then
                                            facet.m_Points(pointIndex).Y += (vecTo.Y - vecFrom.Y)
                                        Else
                                            facet.m_Points(pointIndex).X = (vecTo.X - vecOrigin.X) / (vecFrom.X - vecOrigin.X) * (facet.m_Points(pointIndex).X - vecOrigin.X) + vecOrigin.X
                                        End If
                                    End If
                                ElseIf facet.m_Points(pointIndex).X <> vecOrigin.X Then
                                    If facet.m_Points(pointIndex).X = vecFrom.X Then
                                        facet.m_Points(pointIndex).X = vecTo.X
                                    Else
                                        facet.m_Points(pointIndex).X = (vecTo.X - vecOrigin.X) / (vecFrom.X - vecOrigin.X) * (facet.m_Points(pointIndex).X - vecOrigin.X) + vecOrigin.X
                                    End If
                                End If
                            Case EViewType.Front
                                If mode = E2DTweakMode.Rhombus Then
                                    If facet.m_Points(pointIndex).X <> vecOrigin.X Then
                                        If facet.m_Points(pointIndex).X = vecFrom.X Then
                                            facet.m_Points(pointIndex).Z += (vecTo.Z - vecFrom.Z)
                                        Else
                                            facet.m_Points(pointIndex).X = (vecTo.X - vecOrigin.X) / (vecFrom.X - vecOrigin.X) * (facet.m_Points(pointIndex).X - vecOrigin.X) + vecOrigin.X
                                        End If
                                    End If
                                ElseIf facet.m_Points(pointIndex).X <> vecOrigin.X Then
                                    If facet.m_Points(pointIndex).X = vecFrom.X Then
                                        facet.m_Points(pointIndex).X = vecTo.X
                                    Else
                                        facet.m_Points(pointIndex).X = (vecTo.X - vecOrigin.X) / (vecFrom.X - vecOrigin.X) * (facet.m_Points(pointIndex).X - vecOrigin.X) + vecOrigin.X
                                    End If
                                End If
                            Case EViewType.Side
                                If mode = E2DTweakMode.Rhombus Then
                                    If facet.m_Points(pointIndex).Y <> vecOrigin.Y Then
                                        If facet.m_Points(pointIndex).Y = vecFrom.Y Then
                                            facet.m_Points(pointIndex).Z += (vecTo.Z - vecFrom.Z)
                                        Else
                                            facet.m_Points(pointIndex).Y = (vecTo.Y - vecOrigin.Y) / (vecFrom.Y - vecOrigin.Y) * (facet.m_Points(pointIndex).Y - vecOrigin.Y) + vecOrigin.Y
                                        End If
                                    End If
                                ElseIf facet.m_Points(pointIndex).Y <> vecOrigin.Y Then
                                    If facet.m_Points(pointIndex).Y = vecFrom.Y Then
                                        facet.m_Points(pointIndex).Y = vecTo.Y
                                    Else
                                        facet.m_Points(pointIndex).Y = (vecTo.Y - vecOrigin.Y) / (vecFrom.Y - vecOrigin.Y) * (facet.m_Points(pointIndex).Y - vecOrigin.Y) + vecOrigin.Y
                                    End If
                                End If
                        End Select
                    ' Corner handles scale both view axes at once and have no Rhombus variant.
                    Case EHotNodeLocation.topleft, EHotNodeLocation.topright, EHotNodeLocation.bottomleft, EHotNodeLocation.bottomright
                        Select Case view
                            Case EViewType.Top
                                If facet.m_Points(pointIndex).X <> vecOrigin.X Then
                                    If facet.m_Points(pointIndex).X = vecFrom.X Then
                                        facet.m_Points(pointIndex).X = vecTo.X
                                    Else
                                        facet.m_Points(pointIndex).X = (vecTo.X - vecOrigin.X) / (vecFrom.X - vecOrigin.X) * (facet.m_Points(pointIndex).X - vecOrigin.X) + vecOrigin.X
                                    End If
                                End If
                                If facet.m_Points(pointIndex).Y <> vecOrigin.Y Then
                                    If facet.m_Points(pointIndex).Y = vecFrom.Y Then
                                        facet.m_Points(pointIndex).Y = vecTo.Y
                                    Else
                                        facet.m_Points(pointIndex).Y = (vecTo.Y - vecOrigin.Y) / (vecFrom.Y - vecOrigin.Y) * (facet.m_Points(pointIndex).Y - vecOrigin.Y) + vecOrigin.Y
                                    End If
                                End If
                            Case EViewType.Front
                                If facet.m_Points(pointIndex).X <> vecOrigin.X Then
                                    If facet.m_Points(pointIndex).X = vecFrom.X Then
                                        facet.m_Points(pointIndex).X = vecTo.X
                                    Else
                                        facet.m_Points(pointIndex).X = (vecTo.X - vecOrigin.X) / (vecFrom.X - vecOrigin.X) * (facet.m_Points(pointIndex).X - vecOrigin.X) + vecOrigin.X
                                    End If
                                End If
                                If facet.m_Points(pointIndex).Z <> vecOrigin.Z Then
                                    If facet.m_Points(pointIndex).Z = vecFrom.Z Then
                                        facet.m_Points(pointIndex).Z = vecTo.Z
                                    Else
                                        facet.m_Points(pointIndex).Z = (vecTo.Z - vecOrigin.Z) / (vecFrom.Z - vecOrigin.Z) * (facet.m_Points(pointIndex).Z - vecOrigin.Z) + vecOrigin.Z
                                    End If
                                End If
                            Case EViewType.Side
                                If facet.m_Points(pointIndex).Z <> vecOrigin.Z Then
                                    If facet.m_Points(pointIndex).Z = vecFrom.Z Then
                                        facet.m_Points(pointIndex).Z = vecTo.Z
                                    Else
                                        facet.m_Points(pointIndex).Z = (vecTo.Z - vecOrigin.Z) / (vecFrom.Z - vecOrigin.Z) * (facet.m_Points(pointIndex).Z - vecOrigin.Z) + vecOrigin.Z
                                    End If
                                End If
                                If facet.m_Points(pointIndex).Y <> vecOrigin.Y Then
                                    If facet.m_Points(pointIndex).Y = vecFrom.Y Then
                                        facet.m_Points(pointIndex).Y = vecTo.Y
                                    Else
                                        facet.m_Points(pointIndex).Y = (vecTo.Y - vecOrigin.Y) / (vecFrom.Y - vecOrigin.Y) * (facet.m_Points(pointIndex).Y - vecOrigin.Y) + vecOrigin.Y
                                    End If
                                End If
                        End Select
                End Select
            Next
            ' The facet's texture axes are reprojected here after its points move, so the rebuild
            ' below passes False for reprojection.
            facet.ReProjectUV()
        Next

        ErrorMessage = ""
        ' On failure the facet points keep their stretched values while m_Faces keeps the faces of
        ' the last successful build.
        If BuildBrushFaces(ErrorMessage, False, True) Then
            Return True
        End If
        MsgBox("Invalid brush on stretch!", MsgBoxStyle.OkOnly)
        Return False
    End Function

    ''' <summary>
    ''' Faces nearly edge-on to a view, with a normal component within 0.02 of zero on that view's
    ''' axis, would draw as a line and are skipped. The second 2D coordinate is negated, so larger
    ''' world values map to smaller y. Each outline gets a depth that Add2DProjection uses to keep
    ''' one of two faces with matching outlines.
    ''' </summary>
    Public Sub Build2DProjections()
        m_front2DPaths.Clear()
        m_side2DPaths.Clear()
        m_top2DPaths.Clear()

        Dim face As CFace
        Dim minY As Single
        Dim frontPoints As List(Of Vector2)
        Dim frontVertex As CustomVertex.PositionTextured
        Dim maxX As Single
        Dim sidePoints As List(Of Vector2)
        Dim sideVertex As CustomVertex.PositionTextured
        Dim maxZ As Single
        Dim topPoints As List(Of Vector2)
        Dim topVertex As CustomVertex.PositionTextured

        For Each face In m_Faces
            If face.m_Normal.Y > 0.02 OrElse face.m_Normal.Y < -0.02F Then
                frontPoints = New List(Of Vector2)
                ' Seeded with the world limit and then lowered. The depth passed is -minY, so a
                ' face at smaller Y has the larger depth.
                minY = C_WORLD
                For Each frontVertex In face.m_vertices
                    frontPoints.Add(New Vector2(frontVertex.X, -frontVertex.Z))
                    If frontVertex.Y < minY Then
                        minY = frontVertex.Y
                    End If
                Next
                Add2DProjection(frontPoints, m_front2DPaths, -minY)
            End If
            If face.m_Normal.X > 0.02 OrElse face.m_Normal.X < -0.02F Then
                sidePoints = New List(Of Vector2)
                ' Seeded with the negative world limit and raised to the largest X of the face,
                ' which becomes its depth.
                maxX = -C_WORLD
                For Each sideVertex In face.m_vertices
                    sidePoints.Add(New Vector2(sideVertex.Y, -sideVertex.Z))
                    If sideVertex.X > maxX Then
                        maxX = sideVertex.X
                    End If
                Next
                Add2DProjection(sidePoints, m_side2DPaths, maxX)
            End If
            If face.m_Normal.Z > 0.02 OrElse face.m_Normal.Z < -0.02F Then
                topPoints = New List(Of Vector2)
                ' Same as the side view, using the largest Z as the depth.
                maxZ = -C_WORLD
                For Each topVertex In face.m_vertices
                    topPoints.Add(New Vector2(topVertex.X, -topVertex.Y))
                    If topVertex.Z > maxZ Then
                        maxZ = topVertex.Z
                    End If
                Next
                Add2DProjection(topPoints, m_top2DPaths, maxZ)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opposite faces of a box project to the same outline. The list is walked backward so RemoveAt
    ''' is safe; an equal outline with equal or greater depth makes the new one be dropped, and
    ''' otherwise the old one is removed. In the front view, a face at y = 10 has depth -10 and
    ''' gives way to a face at y = 0 with depth 0.
    ''' </summary>
    Private Sub Add2DProjection(ByRef rawPoints As List(Of Vector2), ByRef list As List(Of CFace2DProjection), ByVal depth As Single)
        Dim projection As CFace2DProjection
        Dim index As Integer

        If list.Count > 0 Then
            For index = list.Count - 1 To 0 Step -1
                If list(index).IsSame(rawPoints) Then
                    If Not (depth > list(index).m_depth) Then
                        Exit Sub
                    End If
                    list.RemoveAt(index)
                End If
            Next
        End If

        projection = New CFace2DProjection
        Dim pointIndex As Integer
        Dim path As Drawing2D.GraphicsPath
        With projection
            path = New Drawing2D.GraphicsPath
            ' Adds one segment for each consecutive pair and sums the points for the centre.
            For pointIndex = 0 To rawPoints.Count - 2
                path.AddLine(New PointF(rawPoints(pointIndex).X, rawPoints(pointIndex).Y), New PointF(rawPoints(pointIndex + 1).X, rawPoints(pointIndex + 1).Y))
                .m_center.X += rawPoints(pointIndex).X
                .m_center.Y += rawPoints(pointIndex).Y
            Next
            ' After the loop the counter holds Count - 1, the last point, so this segment closes
            ' the outline back to the first point.
            path.AddLine(New PointF(rawPoints(pointIndex).X, rawPoints(pointIndex).Y), New PointF(rawPoints(0).X, rawPoints(0).Y))
            .m_center.X += rawPoints(pointIndex).X
            .m_center.Y += rawPoints(pointIndex).Y
            ' The centre is the plain mean of the outline points.
            .m_center.X = .m_center.X / rawPoints.Count
            .m_center.Y = .m_center.Y / rawPoints.Count
            .m_projectedPath = path
            .m_PenColor = m_Color
            ' Keeps the caller's list itself, which later IsSame comparisons use.
            .m_rawpoints = rawPoints
            .m_depth = depth
        End With
        list.Add(projection)
    End Sub

    ''' <summary>
    ''' The 3x3 determinant of the rows A0, A1, A2, found by cofactor expansion along the first row.
    ''' </summary>
    Private Function determinant(ByVal A0() As Single, ByVal A1() As Single, ByVal A2() As Single) As Single
        Return A0(0) * (A1(1) * A2(2) - A1(2) * A2(1)) - A0(1) * (A1(0) * A2(2) - A1(2) * A2(0)) + A0(2) * (A1(0) * A2(1) - A1(1) * A2(0))
    End Function

    ''' <summary>
    ''' The mean of the points; every caller passes a non-empty list.
    ''' </summary>
    Private Function f_CalculateOrigin(ByVal vertices As List(Of Vector3)) As Vector3
        Dim origin As Vector3 = New Vector3(0, 0, 0)
        Dim index As Integer
        For index = 0 To vertices.Count - 1
            origin.X = origin.X + vertices(index).X
            origin.Y = origin.Y + vertices(index).Y
            origin.Z = origin.Z + vertices(index).Z
        Next
        origin.X = origin.X / vertices.Count
        origin.Y = origin.Y / vertices.Count
        origin.Z = origin.Z / vertices.Count
        Return origin
    End Function

    ''' <summary>
    ''' Casts a ray against each face, split into a fan of triangles from vertex 0. The nearest
    ''' distance over all faces goes into distance, and the face giving it goes into hitFaceIndex.
    ''' When nothing is hit, distance is Single.MaxValue and hitFaceIndex keeps the value passed in.
    ''' </summary>
    Public Function f_TraceVector(ByVal start As Vector3, ByVal direction As Vector3, ByRef distance As Single, Optional ByRef hitFaceIndex As Integer = -1) As Boolean
        Dim hit As Boolean
        Dim face As CFace
        Dim faceIndex As Integer
        Dim closest As Single = Single.MaxValue

        hit = False
        faceIndex = 0
        Dim info As IntersectInformation
        Dim triIndex As Integer
        For faceIndex = 0 To m_Faces.Length - 1
            face = m_Faces(faceIndex)
            If Vector3.Dot(face.m_Normal, direction) <> 90 Then
                info = New IntersectInformation
                For triIndex = 0 To face.m_vertices.Length - 3
                    If Geometry.IntersectTri(face.m_vertices(0).Position, face.m_vertices(triIndex + 1).Position, face.m_vertices(triIndex + 2).Position, start, direction, info) Then
                        ' The triangles of one face share its plane, so any other hit in the same
                        ' face has the same distance; the loop leaves the face after its first hit
                        ' either way.
                        If Not (info.Dist < closest) Then
                            Exit For
                        End If
                        closest = info.Dist
                        hit = True
                        hitFaceIndex = faceIndex
                        Exit For
                    End If
                Next
            End If
        Next
        distance = closest
        If hit Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Each facet moves itself, and the faces and outlines are rebuilt; a failed rebuild is not
    ''' reported.
    ''' </summary>
    Public Sub Move(ByVal vector As Vector3, ByVal moveTexture As Boolean)
        Dim facet As CFacet
        Dim ErrorMessage As String

        For Each facet In m_Facets
            facet.Move(vector, moveTexture)
        Next
        ErrorMessage = ""
        BuildBrushFaces(ErrorMessage, False, True)
    End Sub

    ''' <summary>
    ''' The facets and the editor are cloned and the flags, key and colour are copied. Faces are not
    ''' copied: the BuildBrushFaces call on the clone builds new ones and recomputes the bounds and
    ''' origin that were copied just above.
    ''' </summary>
    Public Function f_Clone() As CBrush
        Dim newBrush As New CBrush

        Dim ErrorMessage As String
        ErrorMessage = ""

        With newBrush
            .m_flags = m_flags

            Dim facet As CFacet
            For Each facet In m_Facets
                .m_Facets.Add(facet.f_Clone)
            Next
            .m_bIsSelected = m_bIsSelected
            .m_bIsPreSelected = m_bIsPreSelected
            .m_key = m_key

            .m_BoundBoxMin = m_BoundBoxMin
            .m_BoundBoxMax = m_BoundBoxMax

            .m_BoundingRadius = m_BoundingRadius

            .m_Origin = m_Origin
            .m_Color = m_Color

            .m_editor = m_editor.Clone

            .BuildBrushFaces(ErrorMessage, False, True)
        End With

        Return newBrush

    End Function

    ''' <summary>
    ''' Tests the current bounds shifted by the offset against plus and minus C_WORLD on each axis;
    ''' a box whose max X is C_WORLD - 10, moved by 20 in X, reports True.
    ''' </summary>
    Public Function f_WouldMoveExceedWorld(ByVal vector As Vector3) As Boolean
        Dim extentMax As Vector3 = Vector3.Add(BoundBoxMax, vector)
        Dim extentMin As Vector3 = Vector3.Add(BoundBoxMin, vector)
        If extentMax.X > C_WORLD Or extentMax.Y > C_WORLD Or extentMax.Z > C_WORLD Then
            Return True
        End If
        If extentMin.X < -C_WORLD Or extentMin.Y < -C_WORLD Or extentMin.Z < -C_WORLD Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' After the facet points are transformed, the rebuild gives a new corner mean. Move then
    ''' shifts by the old origin minus the new one, so m_Origin ends where it was. Textures are not
    ''' moved by that shift.
    ''' </summary>
    Public Sub Scale(ByVal vector As Vector3)
        Dim transform As Matrix = Matrix.Transformation(Me.m_Origin, Quaternion.Zero, vector, Vector3.Empty, Quaternion.Identity, Vector3.Empty)

        Dim ErrorMessage As String

        ErrorMessage = ""

        Dim oldOrigin As Vector3
        oldOrigin = m_Origin
        Dim facet As CFacet
        For Each facet In m_Facets
            facet.m_Points = Vector3.TransformNormal(facet.m_Points, transform)
        Next
        BuildBrushFaces(ErrorMessage, False, True)
        Move(Vector3.Subtract(oldOrigin, m_Origin), False)
    End Sub

    ''' <summary>
    ''' Yaw, pitch and roll come from the Y, X and Z of the vector. Each facet's texture axes are
    ''' turned with its points, and the recentring Move carries the textures along.
    ''' </summary>
    Public Sub Rotate(ByVal vector As Vector3)
        Dim rotation As Quaternion = Quaternion.RotationYawPitchRoll(vector.Y, vector.X, vector.Z)
        Dim transform As Matrix = Matrix.Transformation(Me.m_Origin, Quaternion.Identity, New Vector3(1, 1, 1), Me.m_Origin, rotation, Vector3.Empty)
        Dim ErrorMessage As String

        ErrorMessage = ""
        Dim facet As CFacet
        Dim oldOrigin As Vector3
        oldOrigin = m_Origin
        For Each facet In m_Facets
            facet.m_Points = Vector3.TransformNormal(facet.m_Points, transform)
            facet.RotateUV(rotation)
        Next
        BuildBrushFaces(ErrorMessage, False, True)
        Move(Vector3.Subtract(oldOrigin, m_Origin), True)
    End Sub

    ''' <summary>
    ''' Applies the name held by g_CurrentTexture to each selected face, paired with the facet at
    ''' the same index.
    ''' </summary>
    Public Sub SelectedFaceTextureRealign()
        Dim index As Integer
        For index = 0 To m_Facets.Count - 1
            If m_Faces(index).Selected = True Then
                m_Faces(index).RealignTexture(m_Facets(index), g_CurrentTexture.m_name)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the facet of the lowest-index selected face, or Nothing when no face is selected.
    ''' </summary>
    Public Function GetFacetFromSelectedFace() As CFacet
        Dim index As Integer
        For index = 0 To m_Facets.Count - 1
            If m_Faces(index).Selected = True Then
                Return m_Facets(index)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Cuts the brush with the plane through the three points. Faces with no vertex more than 0.01
    ''' in front of the plane lose their facets, and a new facet on the cutting plane is added. The
    ''' side kept is the inward side that BuildBrushFaces finds from the order of those three
    ''' points. The result is the rebuild's error text, or "" on success.
    ''' </summary>
    Public Function Clip(ByVal planePoints() As Vector3) As String
        Dim facet As CFacet
        Dim plane As Plane
        Dim normalPlane As Plane
        Dim isFrontSide As Boolean
        Dim isBackSide As Boolean
        Dim pointDist As New Single
        Dim ErrorMessage As String
        Dim hasVertexInFront As Boolean

        ErrorMessage = ""

        plane = Plane.FromPoints(planePoints(0), planePoints(1), planePoints(2))

        ' After normalising, A x + B y + C z + D is a true signed distance; for the plane z = 5,
        ' written (0, 0, 1, -5), a point at z = 8 gives 3.
        normalPlane = Plane.Normalize(plane)

        isFrontSide = False
        isBackSide = False


        Dim textureToUse As String
        textureToUse = ""

        Dim facetIndex As Integer
        Dim vertexIndex As Integer
        ' check to see if anything actually being clipped
        For facetIndex = m_Facets.Count - 1 To 0 Step -1
            Dim face As CFace = m_Faces(facetIndex)
            For vertexIndex = 0 To face.m_vertices.Length - 1
                Dim point As Direct3D.CustomVertex.PositionTextured = face.m_vertices(vertexIndex)
                pointDist = normalPlane.A * point.X + normalPlane.B * point.Y + normalPlane.C * point.Z + normalPlane.D

                If pointDist >= 0 Then
                    isFrontSide = True
                Else
                    isBackSide = True
                End If
            Next
        Next
        ' Every vertex on one side, with zero counted as the front, means the plane misses the
        ' brush and nothing is changed.
        If Not isFrontSide OrElse Not isBackSide Then
            Return "Plane does not intersect selected brush."
        End If
        ' This walks downward so RemoveAt never shifts an index that has not been visited yet, and
        ' m_Faces(facetIndex) still pairs with m_Facets(facetIndex) at every remaining step.
        For facetIndex = m_Facets.Count - 1 To 0 Step -1
            facet = m_Facets(facetIndex)
            Dim face As CFace = m_Faces(facetIndex)
            hasVertexInFront = False
            For vertexIndex = 0 To face.m_vertices.Length - 1
                Dim point As Direct3D.CustomVertex.PositionTextured = face.m_vertices(vertexIndex)
                pointDist = normalPlane.A * point.X + normalPlane.B * point.Y + normalPlane.C * point.Z + normalPlane.D

                If pointDist > 0.01F Then
                    hasVertexInFront = True
                End If
            Next

            If Not hasVertexInFront Then
                ' The walk runs downward, so the texture kept is that of the lowest-index facet
                ' removed; it stays "" when no facet is removed.
                textureToUse = facet.m_TextureName
                m_Facets.RemoveAt(facetIndex)
            End If
        Next

        ' The new facet gets the removed side's texture name with fixed default texture settings.
        Dim newFacet As New CFacet(planePoints(0), planePoints(1), planePoints(2), textureToUse, New CTextureUV(1, 1, 0, 1), New CTextureUV(1, 1, 0, 1), 1, 1, 0)
        m_Facets.Add(newFacet)

        BuildBrushFaces(ErrorMessage, False, True)

        Return ErrorMessage

    End Function

    ''' <summary>
    ''' Each face plane is written as -N . X = planeDist, taken through the face origin. A point
    ''' with N . P &lt; N . origin lies on the outer side of an inward-facing face and is reported
    ''' outside. With a normal of (0,0,1) and the face origin at z = 0, a point at z = -1 gives 1
    ''' &gt; 0 and returns False. Points on a plane count as inside, and a brush with no faces
    ''' reports True.
    ''' </summary>
    Public Function PointInBrush(ByVal point As Vector3) As Boolean
        Dim planeDist As Single
        Dim pointDist As Single
        Dim face As CFace
        For Each face In m_Faces
            planeDist = -face.m_Normal.X * face.m_Origin.X - face.m_Normal.Y * face.m_Origin.Y - face.m_Normal.Z * face.m_Origin.Z
            pointDist = Vector3.Dot(-face.m_Normal, point)
            If pointDist > planeDist Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
