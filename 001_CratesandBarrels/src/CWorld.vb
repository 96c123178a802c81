''' <summary>
''' The level behind g_world: the map read from a .vmf file, its world brushes (drawn, and collided
''' with unless flagged non-solid) and the game objects made from its entities.
''' </summary>
Public Class CWorld

    Private m_map As CMap
    ''' <summary>
    ''' World brushes whose faces were built, in file order.
    ''' </summary>
    Private m_brushes As New List(Of CBrush)
    ''' <summary>
    ''' Keyed by CFace.m_TextureNameIndex; a name without a texture has no entry.
    ''' </summary>
    Private m_textures As New Dictionary(Of Integer, Texture)

    ''' <summary>
    ''' Reads the map, builds every brush's faces and adds a game object for each entity class the
    ''' game knows (others are left in the map). False, with the reason in sError, on any failure.
    ''' </summary>
    Public Function LoadMap(ByVal path As String, ByRef sError As String) As Boolean
        m_map = New CMap
        If CHL2Map.ReadMap(path, m_map, sError) = False Then Return False

        Try
            For Each brush As CBrush In m_map.m_WorldSpawn.Brushes
                If brush.BuildBrushFaces(sError, False, False) = False Then
                    sError = path & ", solid " & brush.m_key & ": " & sError
                    Return False
                End If
                m_brushes.Add(brush)
            Next

            Dim mapEnt As CMapEntity
            For i As Integer = 0 To m_map.BrushEntityCount - 1
                mapEnt = m_map.GetBrushEntityByIndex(i)
                For Each brush As CBrush In mapEnt.Brushes
                    If brush.BuildBrushFaces(sError, False, False) = False Then
                        sError = path & ", solid " & brush.m_key & ": " & sError
                        Return False
                    End If
                Next
                ' A brush entity's position is the centre of its brushes.
                mapEnt.BuildBoundingBox()
                mapEnt.Origin = 0.5F * (mapEnt.BoundBoxMin + mapEnt.BoundBoxMax)
                CreateObject(mapEnt)
            Next
            For i As Integer = 0 To m_map.PointEntityCount - 1
                CreateObject(m_map.GetPointEntityByIndex(i))
            Next

            LoadTextures()
        Catch ex As Exception
            sError = path & ": " & ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Makes, places and spawns the game object for a map entity. Origin "x y z" is the position
    ''' of a point entity; angles "pitch yaw roll" in degrees become m_angles (roll, pitch, yaw) in
    ''' radians, so m_angles.Z turns about the up axis. An object that could not load its model
    ''' flags itself for removal and is not added.
    ''' </summary>
    Private Sub CreateObject(ByVal mapEnt As CMapEntity)
        Dim obj As CRenderObject
        Select Case mapEnt.GetClassName
            Case "func_door"
                obj = New CFuncDoorSliding(mapEnt)
            Case "prop_door_rotating"
                obj = New CPropDoorRotating(mapEnt.GetPropertyValue("model"))
            Case "prop_static"
                obj = New CPropStatic(mapEnt.GetPropertyValue("model"))
            Case "npc_headcrab"
                obj = New CHeadCrab(CHeadCrab.EHeadCrabType.Classic)
            Case "npc_headcrab_fast"
                obj = New CHeadCrab(CHeadCrab.EHeadCrabType.Fast)
            Case "npc_headcrab_black"
                obj = New CHeadCrab(CHeadCrab.EHeadCrabType.Black)
            Case "npc_rollermine"
                obj = New CRollerMine()
            Case Else
                Exit Sub
        End Select
        If obj.m_BRemoveMe Then Exit Sub

        If mapEnt.BrushCount = 0 Then
            Dim origin() As String = mapEnt.GetPropertyValue("origin").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If origin.Length = 3 Then
                obj.m_Position = New Vector3(ParseSingle(origin(0)), ParseSingle(origin(1)), ParseSingle(origin(2)))
            End If
        End If
        Dim angles() As String = mapEnt.GetPropertyValue("angles").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If angles.Length = 3 Then
            obj.m_angles = CSng(Math.PI / 180) * New Vector3(ParseSingle(angles(2)), ParseSingle(angles(0)), ParseSingle(angles(1)))
        End If

        obj.LoadPropertiesFromMapEntity(mapEnt)
        g_ObjectManager.AddObject(obj)
        obj.Spawn()
    End Sub

    Private Shared Function ParseSingle(ByVal s As String) As Single
        Return Single.Parse(s, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' One texture per face texture name of the world and brush entity brushes, from the media
    ''' library; names it lacks get none.
    ''' </summary>
    Private Sub LoadTextures()
        Dim brushes As New List(Of CBrush)(m_brushes)
        For i As Integer = 0 To m_map.BrushEntityCount - 1
            brushes.AddRange(m_map.GetBrushEntityByIndex(i).Brushes)
        Next
        For Each brush As CBrush In brushes
            For Each face As CFace In brush.m_Faces
                If Not m_textures.ContainsKey(face.m_TextureNameIndex) Then
                    Dim tex As Texture = LoadTexture(face.TextureName)
                    If Not tex Is Nothing Then m_textures.Add(face.m_TextureNameIndex, tex)
                End If
            Next
        Next
    End Sub

    Private Function LoadTexture(ByVal name As String) As Texture
        Return CMediaLibrary.f_CreateTexture(name, g_Device)
    End Function

    ''' <summary>
    ''' index is a CFace.m_TextureNameIndex. Nothing when that name has no texture.
    ''' </summary>
    Public Function GetTexture(ByVal index As Integer) As Texture
        If m_textures.ContainsKey(index) Then Return m_textures(index)
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws every world face as a lit triangle fan in world coordinates, with its texture, or
    ''' untextured when it has none.
    ''' </summary>
    Public Sub Render(ByVal dev As Device)
        dev.Transform.World = Matrix.Identity
        dev.VertexFormat = CustomVertex.PositionNormalTextured.Format
        Dim output() As CustomVertex.PositionNormalTextured = Nothing
        For Each brush As CBrush In m_brushes
            For Each face As CFace In brush.m_Faces
                face.GetPositionNormalTexturedVertices(output)
                dev.SetTexture(0, GetTexture(face.m_TextureNameIndex))
                dev.DrawUserPrimitives(PrimitiveType.TriangleFan, face.m_vertices.Length - 2, output)
            Next
        Next
        dev.SetTexture(0, Nothing)
    End Sub

    ''' <summary>
    ''' Draws the world faces in one flat colour into the radar, whose view and scaling the caller
    ''' has set (CRadar.DrawRadar).
    ''' </summary>
    Public Sub DrawRadar(ByVal dev As Device)
        dev.VertexFormat = CustomVertex.PositionNormalColored.Format
        Dim output() As CustomVertex.PositionNormalColored = Nothing
        For Each brush As CBrush In m_brushes
            For Each face As CFace In brush.m_Faces
                face.GetPositionNormalColoredVertices(Drawing.Color.DimGray.ToArgb, output)
                dev.DrawUserPrimitives(PrimitiveType.TriangleFan, face.m_vertices.Length - 2, output)
            Next
        Next
    End Sub

    ''' <summary>
    ''' True when obj, at its position one g_deltaTime ahead, touches a solid world brush. The hit
    ''' face's outward unit normal goes into the second argument and the contact point on it into
    ''' the third.
    ''' Objects that don't collide never hit.
    ''' </summary>
    Public Function CheckCollisions(ByVal obj As CInteractingObject, ByRef hitNormal As Vector3, ByRef hitPoint As Vector3) As Boolean
        If obj.m_collisionCheckType = ECollisionCheck.NONE Then Return False
        For Each brush As CBrush In m_brushes
            If Not brush.FlagSet(EBrushFlags.NONSOLID) AndAlso ObjectHitBrush(brush, obj, hitPoint, hitNormal) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when the point lies inside (or on) any solid world brush.
    ''' </summary>
    Public Function IsSpawnPointInBrush(ByVal point As Vector3) As Boolean
        For Each brush As CBrush In m_brushes
            If Not brush.FlagSet(EBrushFlags.NONSOLID) AndAlso brush.PointInBrush(point) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub Dispose()
        For Each tex As Texture In m_textures.Values
            tex.Dispose()
        Next
        m_textures.Clear()
        m_brushes.Clear()
    End Sub

End Class
