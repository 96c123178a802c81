Namespace My

    ''' <summary>
    ''' The geometry helpers that the game files call unqualified: view frustum, distances and
    ''' collision tests.
    ''' </summary>
    Partial Module Globals

        ''' <summary>
        ''' Left, right, bottom, top, near and far planes of the last camera given to
        ''' BuildCameraFrustum, with unit normals pointing into the view. All zero until then, so
        ''' everything counts as in view.
        ''' </summary>
        Private m_frustumPlanes(5) As Plane

        ''' <summary>
        ''' Takes the six planes out of view * projection (Direct3D row vectors, depth 0 to 1).
        ''' </summary>
        Public Sub BuildCameraFrustum(ByVal view As Matrix, ByVal projection As Matrix)
            Dim m As Matrix = view * projection
            m_frustumPlanes(0) = Plane.Normalize(New Plane(m.M14 + m.M11, m.M24 + m.M21, m.M34 + m.M31, m.M44 + m.M41))
            m_frustumPlanes(1) = Plane.Normalize(New Plane(m.M14 - m.M11, m.M24 - m.M21, m.M34 - m.M31, m.M44 - m.M41))
            m_frustumPlanes(2) = Plane.Normalize(New Plane(m.M14 + m.M12, m.M24 + m.M22, m.M34 + m.M32, m.M44 + m.M42))
            m_frustumPlanes(3) = Plane.Normalize(New Plane(m.M14 - m.M12, m.M24 - m.M22, m.M34 - m.M32, m.M44 - m.M42))
            m_frustumPlanes(4) = Plane.Normalize(New Plane(m.M13, m.M23, m.M33, m.M43))
            m_frustumPlanes(5) = Plane.Normalize(New Plane(m.M14 - m.M13, m.M24 - m.M23, m.M34 - m.M33, m.M44 - m.M43))
        End Sub

        ''' <summary>
        ''' False only when the sphere lies wholly outside one of the frustum planes.
        ''' </summary>
        Public Function IsInFrustum(ByVal position As Vector3, ByVal radius As Single) As Boolean
            For Each p As Plane In m_frustumPlanes
                If p.A * position.X + p.B * position.Y + p.C * position.Z + p.D < -radius Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Shortest distance from point to the line through lineStart along direction.
        ''' </summary>
        Public Function VecPointMinDist(ByVal lineStart As Vector3, ByVal direction As Vector3, ByVal point As Vector3) As Single
            Return Vector3.Length(Vector3.Cross(point - lineStart, Vector3.Normalize(direction)))
        End Function

        ''' <summary>
        ''' Exchanges momentum between two objects along normal, as an elastic collision of their
        ''' masses (an object without mass counts as 1). The sign of normal does not matter. False,
        ''' with nothing changed, when the two are already moving apart.
        ''' </summary>
        Public Function ElasticCollide(ByVal obj1 As CInteractingObject, ByVal obj2 As CInteractingObject, ByVal normal As Vector3) As Boolean
            Dim n As Vector3 = Vector3.Normalize(normal)
            Dim closing As Single = Vector3.Dot(obj1.m_velocity - obj2.m_velocity, obj2.m_Position - obj1.m_Position)
            If closing <= 0 Then Return False

            Dim m1 As Single = Math.Max(obj1.m_mass, 1)
            Dim m2 As Single = Math.Max(obj2.m_mass, 1)
            Dim impulse As Single = 2 * Vector3.Dot(obj1.m_velocity - obj2.m_velocity, n) / (m1 + m2)
            obj1.m_velocity -= (impulse * m2) * n
            obj2.m_velocity += (impulse * m1) * n
            Return True
        End Function

        ''' <summary>
        ''' True when the sphere touches the box. normal is the unit vector from the box's nearest
        ''' point to the centre (a face normal when the centre is over a face, or the face nearest
        ''' to it when the centre is inside), and point is where the sphere's surface meets that
        ''' direction.
        ''' </summary>
        Public Function SphereHitAABB(ByVal center As Vector3, ByVal radius As Single, ByVal bbMin As Vector3, ByVal bbMax As Vector3, ByRef pointOnSphere As Vector3, ByRef normal As Vector3) As Boolean
            Dim closest As Vector3
            closest.X = Math.Max(bbMin.X, Math.Min(center.X, bbMax.X))
            closest.Y = Math.Max(bbMin.Y, Math.Min(center.Y, bbMax.Y))
            closest.Z = Math.Max(bbMin.Z, Math.Min(center.Z, bbMax.Z))

            Dim offset As Vector3 = center - closest
            If Vector3.Length(offset) > radius Then Return False

            If offset = Vector3.Empty Then
                ' The centre is inside: push out through the nearest face.
                Dim distances() As Single = {center.X - bbMin.X, bbMax.X - center.X, center.Y - bbMin.Y, bbMax.Y - center.Y, center.Z - bbMin.Z, bbMax.Z - center.Z}
                Dim directions() As Vector3 = {New Vector3(-1, 0, 0), New Vector3(1, 0, 0), New Vector3(0, -1, 0), New Vector3(0, 1, 0), New Vector3(0, 0, -1), New Vector3(0, 0, 1)}
                Dim nearest As Integer = 0
                For i As Integer = 1 To 5
                    If distances(i) < distances(nearest) Then nearest = i
                Next
                normal = directions(nearest)
            Else
                normal = Vector3.Normalize(offset)
            End If
            pointOnSphere = center - radius * normal
            Return True
        End Function

        ''' <summary>
        ''' True when obj's sphere, at its position one g_deltaTime ahead, touches the convex brush:
        ''' it is within its radius of every face plane. The face it is farthest outside of is the
        ''' one hit: its outward unit normal (CFace.m_Normal points into the solid) goes into
        ''' vecHitNormal and the centre's foot on that plane into vecHitPoint.
        ''' </summary>
        Public Function ObjectHitBrush(ByVal brush As CBrush, ByVal obj As CInteractingObject, ByRef vecHitPoint As Vector3, ByRef vecHitNormal As Vector3) As Boolean
            If brush.m_Faces.Length = 0 Then Return False
            Dim center As Vector3 = obj.BoundingSphereCenter + obj.m_velocity * g_deltaTime
            Dim maxDistance As Single = Single.MinValue
            Dim outward As Vector3
            For Each face As CFace In brush.m_Faces
                Dim n As Vector3 = -Vector3.Normalize(face.m_Normal)
                Dim distance As Single = Vector3.Dot(n, center - face.m_Origin)
                If distance > obj.m_radius Then Return False
                If distance > maxDistance Then
                    maxDistance = distance
                    outward = n
                End If
            Next
            vecHitNormal = outward
            vecHitPoint = center - maxDistance * outward
            Return True
        End Function

    End Module

End Namespace
