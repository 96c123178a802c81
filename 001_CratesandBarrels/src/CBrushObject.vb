''' <summary>
''' Base class for world geometry built from map brushes. The constructor copies a map entity's
''' brushes and bounds, Render draws their visible textured faces, and CheckCollision and TraceRay
''' test objects and rays against them. Each frame only the collision-tested flag is cleared, so a
''' brush object never moves by itself.
''' </summary>
Public MustInherit Class CBrushObject
    Inherits CInteractingObject

    ' Methods
    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' The vertex format must match the PositionNormalTextured vertices drawn below.
        device.VertexFormat = (Microsoft.DirectX.Direct3D.VertexFormats.Position Or Microsoft.DirectX.Direct3D.VertexFormats.Normal Or Microsoft.DirectX.Direct3D.VertexFormats.Texture1)
        Dim texture As Microsoft.DirectX.Direct3D.Texture = Nothing
        Dim i As Integer = 0
        Do While (i <= (Me.m_brushes.Length - 1))
            Dim face As MFCore.CFace
            For Each face In Me.m_brushes(i).m_Faces
                ' Faces that are culled, or whose texture the world cannot supply, are skipped.
                If Not face.m_culled Then
                    texture = My.Globals.g_world.GetTexture(face.m_TextureNameIndex)
                    If (Not texture Is Nothing) Then
                        Dim output As Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured()
                        face.GetPositionNormalTexturedVertices(output)
                        device.SetTexture(0, texture)
                        ' A face with n vertices draws as a fan of n - 2 triangles, so a quad
                        ' gives 2.
                        device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleFan, (face.m_vertices.Length - 2), output)
                    End If
                End If
            Next
            i = (i + 1)
        Loop
    End Sub

    Public Sub New(ByVal mapEnt As MFCore.CMapEntity)
        MyBase.New()
        ' A BrushCount of zero gives an empty array, and the loop below then copies nothing.
        Me.m_brushes = New MFCore.CBrush((mapEnt.BrushCount - 1)) {}
        Dim i As Integer = 0
        Do While (i <= (mapEnt.BrushCount - 1))
            Me.m_brushes(i) = mapEnt.GetBrushByIndex(i)
            i = (i + 1)
        Loop
        Me.m_Position = mapEnt.Origin
        ' Bounds are stored relative to the origin: origin (100, 0, 0) with box min (90, -10, -10)
        ' gives (-10, -10, -10).
        Me.m_bbMin = (mapEnt.BoundBoxMin - Me.m_Position)
        Me.m_bbMax = (mapEnt.BoundBoxMax - Me.m_Position)
        Me.m_radius = mapEnt.BoundingRadius
        Me.m_collisionCheckType = ECollisionCheck.BRUSH
        Me.m_bodyType = EBodyType.UNBREAKABLE
    End Sub

    Public Overrides Sub OnFrameUpdate()
        Me.m_collisionTested = False
    End Sub


    Public Function CheckCollision(ByVal obj As CInteractingObject, ByRef vecHitPoint As Microsoft.DirectX.Vector3, ByRef vecHitNormal As Microsoft.DirectX.Vector3) As Boolean
        Dim brush As MFCore.CBrush
        ' Returns at the first brush hit, so the hit point and normal come from that brush, which
        ' need not be the closest.
        For Each brush In Me.m_brushes
            If My.Globals.ObjectHitBrush(brush, obj, vecHitPoint, vecHitNormal) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function TraceRay(ByVal rayStart As Microsoft.DirectX.Vector3, ByVal rayDirection As Microsoft.DirectX.Vector3, ByRef vecHitPoint As Microsoft.DirectX.Vector3, ByRef vecHitNormal As Microsoft.DirectX.Vector3) As Boolean
        Dim hit As Boolean
        Dim hitDistance As Single = Single.MaxValue
        Dim faceIndex As Integer
        Dim nearestDistance As Single = Single.MaxValue
        ' Normalized so that the distance from f_TraceVector is in world units and can rebuild the
        ' hit point below.
        rayDirection = Microsoft.DirectX.Vector3.Normalize(rayDirection)
        Dim brush As MFCore.CBrush
        For Each brush In Me.m_brushes
            ' Nonsolid brushes are ignored, and among the rest the nearest hit wins: hits at 50
            ' and 30 keep 30. With no hit, the outputs stay unchanged and False is returned.
            If ((Not brush.FlagSet(MFCore.EBrushFlags.NONSOLID) AndAlso brush.f_TraceVector(rayStart, rayDirection, hitDistance, faceIndex)) AndAlso (hitDistance < nearestDistance)) Then
                nearestDistance = hitDistance
                vecHitNormal = -brush.m_Faces(faceIndex).m_Normal
                vecHitPoint = (rayStart + (hitDistance * rayDirection))
                hit = True
            End If
        Next
        Return hit
    End Function


    ' Fields
    Protected m_brushes() As MFCore.CBrush
End Class
