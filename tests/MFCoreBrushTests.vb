''' <summary>
''' Brush faces built from facet planes, as a map's solids are built.
''' </summary>
Public Class MFCoreBrushTests

    ''' <summary>
    ''' A box brush from six facets, each given by three points in the order whose cross product
    ''' (p2 - p1) x (p0 - p1) points into the box.
    ''' </summary>
    Private Shared Function BoxBrush(ByVal min As Vector3, ByVal max As Vector3) As CBrush
        Dim brush As New CBrush
        brush.AddFacet(Facet(New Vector3(max.X, min.Y, min.Z), New Vector3(min.X, min.Y, min.Z), New Vector3(min.X, min.Y, max.Z)))
        brush.AddFacet(Facet(New Vector3(min.X, min.Y, max.Z), New Vector3(min.X, max.Y, max.Z), New Vector3(max.X, max.Y, max.Z)))
        brush.AddFacet(Facet(New Vector3(max.X, max.Y, min.Z), New Vector3(max.X, min.Y, min.Z), New Vector3(max.X, min.Y, max.Z)))
        brush.AddFacet(Facet(New Vector3(min.X, max.Y, min.Z), New Vector3(max.X, max.Y, min.Z), New Vector3(max.X, max.Y, max.Z)))
        brush.AddFacet(Facet(New Vector3(min.X, max.Y, min.Z), New Vector3(min.X, min.Y, min.Z), New Vector3(max.X, min.Y, min.Z)))
        brush.AddFacet(Facet(New Vector3(min.X, min.Y, min.Z), New Vector3(min.X, max.Y, min.Z), New Vector3(min.X, max.Y, max.Z)))
        Return brush
    End Function

    Private Shared Function Facet(ByVal p0 As Vector3, ByVal p1 As Vector3, ByVal p2 As Vector3) As CFacet
        Return New CFacet(p0, p1, p2, "dev/dev_blendmeasure", New CTextureUV(1, 0, 0, 0), New CTextureUV(0, 0, -1, 0), 1, 1, 0)
    End Function

    Private Shared Sub AssertNear(ByVal expected As Vector3, ByVal actual As Vector3)
        Assert.True((actual - expected).Length < 0.001F, "expected " & Text(expected) & ", got " & Text(actual))
    End Sub

    Private Shared Function Text(ByVal v As Vector3) As String
        Return "(" & v.X & ", " & v.Y & ", " & v.Z & ")"
    End Function

    <Fact>
    Public Sub BoxFromSixPlanesGivesSixQuadsWithTheBoxBounds()
        Dim min As New Vector3(10, -20, 0)
        Dim max As New Vector3(70, 40, 25)
        Dim brush As CBrush = BoxBrush(min, max)
        Dim sError As String = ""

        Assert.True(brush.BuildBrushFaces(sError, True, True), sError)

        Assert.Equal(6, brush.m_Faces.Length)
        AssertNear(New Vector3(10, -20, 0), brush.BoundBoxMin)
        AssertNear(New Vector3(70, 40, 25), brush.BoundBoxMax)
        AssertNear(New Vector3(40, 10, 12.5F), brush.m_Origin)
        For Each face As CFace In brush.m_Faces
            Assert.Equal(4, face.m_vertices.Length)
            ' The normal points into the box: the face's centre plus the normal is inside.
            Dim inward As Vector3 = face.m_Origin + face.m_Normal
            Assert.True(inward.X > min.X AndAlso inward.X < max.X OrElse face.m_Normal.X = 0)
            Assert.True(inward.Y > min.Y AndAlso inward.Y < max.Y OrElse face.m_Normal.Y = 0)
            Assert.True(inward.Z > min.Z AndAlso inward.Z < max.Z OrElse face.m_Normal.Z = 0)
            ' The corners go round the face: each turn has the same sense about the normal, so
            ' a fan from the first corner covers the face.
            For v As Integer = 0 To 3
                Dim a As Vector3 = face.m_vertices(v).Position
                Dim b As Vector3 = face.m_vertices((v + 1) Mod 4).Position
                Dim c As Vector3 = face.m_vertices((v + 2) Mod 4).Position
                Assert.True(Vector3.Dot(Vector3.Cross(b - a, c - b), face.m_Normal) > 0)
            Next
        Next
        ' The first facet is the plane Y = -20, whose face spans the box in X and Z.
        AssertNear(New Vector3(0, 1, 0), brush.m_Faces(0).m_Normal)
        AssertNear(New Vector3(40, -20, 12.5F), brush.m_Faces(0).m_Origin)
    End Sub

    <Fact>
    Public Sub PointInBrushTellsInsideFromOutside()
        Dim brush As CBrush = BoxBrush(New Vector3(10, -20, 0), New Vector3(70, 40, 25))
        Dim sError As String = ""
        Assert.True(brush.BuildBrushFaces(sError, False, True), sError)

        Assert.True(brush.PointInBrush(New Vector3(40, 10, 12)))
        Assert.True(brush.PointInBrush(New Vector3(69, -19, 1)))
        Assert.False(brush.PointInBrush(New Vector3(71, 10, 12)))
        Assert.False(brush.PointInBrush(New Vector3(40, -21, 12)))
        Assert.False(brush.PointInBrush(New Vector3(40, 10, 26)))
        Assert.False(brush.PointInBrush(New Vector3(9, 41, -1)))
    End Sub

    <Fact>
    Public Sub RhombusDragOfTheTopEdgeInTheTopViewSlidesThatEdgeAndKeepsOtherPointsAcross()
        Dim brush As CBrush = BoxBrush(New Vector3(0, 0, 0), New Vector3(64, 64, 64))
        ' The bottom plane is given by a point inside the box, between the fixed and the dragged
        ' edge, instead of its corner at (0, 64, 0).
        brush.m_Facets(4) = Facet(New Vector3(32, 32, 0), New Vector3(0, 0, 0), New Vector3(64, 0, 0))
        Dim sError As String = ""
        Assert.True(brush.BuildBrushFaces(sError, True, True), sError)

        ' The top edge, Y = 64, is dragged 16 along X; the bottom edge, Y = 0, stays.
        Assert.True(brush.Stretch(EViewType.Top, EHotNodeLocation.top, E2DTweakMode.Rhombus, New Vector3(0, 0, 0), New Vector3(64, 64, 0), New Vector3(80, 64, 0)))

        AssertNear(New Vector3(32, 32, 0), brush.m_Facets(4).m_Points(0))
        AssertNear(New Vector3(80, 64, 64), brush.m_Facets(1).m_Points(2))
        AssertNear(New Vector3(0, 0, 0), brush.BoundBoxMin)
        AssertNear(New Vector3(80, 64, 64), brush.BoundBoxMax)
    End Sub

    <Fact>
    Public Sub FaceRadiusIsHalfTheDiagonalOfItsOwnBox()
        Dim brush As CBrush = BoxBrush(New Vector3(10, -20, 0), New Vector3(70, 40, 25))
        Dim sError As String = ""
        Assert.True(brush.BuildBrushFaces(sError, False, True), sError)

        ' Face 0 lies on Y = -20 and spans 60 in X and 25 in Z.
        Dim face As CFace = brush.m_Faces(0)
        Assert.Equal(32.5F, face.m_BoundingRadius, 3)

        ' Moved well away, the face keeps its size and so its radius.
        For v As Integer = 0 To face.m_vertices.Length - 1
            face.m_vertices(v).Position = face.m_vertices(v).Position + New Vector3(1000, 0, 0)
        Next
        face.CalculateBoundingRadius()
        Assert.Equal(32.5F, face.m_BoundingRadius, 3)
    End Sub

End Class
