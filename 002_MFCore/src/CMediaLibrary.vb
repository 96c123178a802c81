Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

''' <summary>
''' The host game's models, materials and sounds, indexed by FillLibrary from its archives under
''' the lower-case names the readers give them. Every member is Shared.
''' </summary>
Public Class CMediaLibrary

    ''' <summary>
    ''' When set, the readers write their directory to the install folder's cache folder, and
    ''' FillLibrary reads a directory from there while it is as new as its archive.
    ''' </summary>
    Public Shared m_useCache As Boolean
    ''' <summary>
    ''' The kinds of archive whose materials are indexed.
    ''' </summary>
    Public Shared m_materialSourceTypes As EMaterialSourceFileType = EMaterialSourceFileType.SOURCEFILE_ALL

    ''' <summary>
    ''' One reader per archive (CUtilityGCF, CUtilityPAK or CUtilityWAD); an entry's
    ''' m_sourceFileIndex points into this list.
    ''' </summary>
    Private Shared m_sourceFiles As New List(Of Object)
    Private Shared m_models As New Dictionary(Of String, CModelLibraryEntry)
    Private Shared m_materials As New Dictionary(Of String, CMaterialLibraryEntry)
    Private Shared m_sounds As New Dictionary(Of String, CSoundLibraryEntry)

    ' Sizes of the records read from the model files.
    Private Const C_MDLVERTEX_SIZE As Integer = 48
    Private Const C_MDLTEXTURE_SIZE As Integer = 64
    Private Const C_MDLBODYPART_SIZE As Integer = 16
    Private Const C_MDLMESH_SIZE As Integer = 116
    Private Const C_VTXBODYPART_SIZE As Integer = 8
    Private Const C_VTXMESH_SIZE As Integer = 9
    Private Const C_VTXSTRIPGROUP_SIZE As Integer = 25
    Private Const C_VTXSTRIP_SIZE As Integer = 27
    Private Const C_VTXVERTEX_SIZE As Integer = 9

    ''' <summary>
    ''' Replaces the library with the contents of the game's archives. The reader is chosen by the
    ''' file's extension (.gcf, .wad, .pak). The first archive holding a name keeps it. False, with
    ''' sError set, when an archive can't be read.
    ''' </summary>
    Public Shared Function FillLibrary(ByVal game As CGame, ByRef messages As String, ByVal useCache As Boolean, ByRef sError As String) As Boolean
        m_useCache = useCache
        m_sourceFiles.Clear()
        m_models.Clear()
        m_materials.Clear()
        m_sounds.Clear()

        For Each fileName As String In game.m_gameContentFiles
            Dim index As Integer = m_sourceFiles.Count
            Dim info As New FileInfo(fileName)
            Dim cacheName As String = Globals.g_InstallDirectory & "\cache\" & Path.ChangeExtension(info.Name, ".cache")
            ' The readers date their cache like the archive, so a cache of another date is stale.
            ' Setting a file's date may drop its last few 100-nanosecond ticks.
            Dim cacheIsCurrent As Boolean = useCache AndAlso info.Exists AndAlso File.Exists(cacheName) AndAlso Math.Abs((File.GetLastWriteTime(cacheName) - info.LastWriteTime).TotalMilliseconds) < 1
            Dim loadError As String = ""

            Select Case info.Extension.ToLower
                Case ".gcf"
                    Dim gcf As New CUtilityGCF
                    If Not (cacheIsCurrent AndAlso gcf.LoadDirectoryFromCache(cacheName, messages, loadError)) Then
                        gcf = New CUtilityGCF
                        loadError = ""
                        If Not gcf.LoadDirectoryFromGCF(fileName, messages, loadError) Then
                            sError = "Unable to read " & fileName & If(loadError <> "", ": " & loadError, "")
                            Return False
                        End If
                    End If
                    m_sourceFiles.Add(gcf)
                    For Each fil As CUtilityGCF.CFileInGCF In gcf.m_files.Values
                        Select Case fil.m_fileType
                            Case CUtilityGCF.EFileInGCFExtension.MDL
                                If Not m_models.ContainsKey(fil.m_fullName) Then
                                    Dim model As New CModelLibraryEntry
                                    model.m_name = fil.m_fullName
                                    model.m_sourceFileIndex = index
                                    m_models.Add(fil.m_fullName, model)
                                End If
                            Case CUtilityGCF.EFileInGCFExtension.VMT
                                If (m_materialSourceTypes And EMaterialSourceFileType.GCF) <> 0 Then
                                    AddMaterial(fil.m_fullName, index, 0, 0, 0)
                                End If
                            Case CUtilityGCF.EFileInGCFExtension.WAV, CUtilityGCF.EFileInGCFExtension.MP3
                                AddSound(fil.m_fullName, fil.m_fullName, index)
                        End Select
                    Next

                Case ".wad"
                    Dim wad As New CUtilityWAD
                    If Not (cacheIsCurrent AndAlso wad.LoadDirectoryFromCache(cacheName, loadError)) Then
                        wad = New CUtilityWAD
                        If Not wad.LoadDirectoryFromWAD(fileName, loadError) Then
                            sError = "Unable to read " & fileName & ": " & loadError
                            Return False
                        End If
                    End If
                    m_sourceFiles.Add(wad)
                    If (m_materialSourceTypes And EMaterialSourceFileType.WAD) <> 0 Then
                        For Each material As CWADMaterial In wad.m_materials.Values
                            AddMaterial(material.m_name, index, material.m_width, material.m_height, material.m_dataOffset)
                        Next
                    End If

                Case ".pak"
                    Dim pak As New CUtilityPAK
                    If Not (cacheIsCurrent AndAlso pak.LoadDirectoryFromCache(cacheName, loadError)) Then
                        pak = New CUtilityPAK
                        If Not pak.LoadDirectoryFromPAK(fileName, loadError) Then
                            sError = "Unable to read " & fileName & ": " & loadError
                            Return False
                        End If
                    End If
                    m_sourceFiles.Add(pak)
                    ' Its sounds lie under sound/, which the key leaves out as the other readers do.
                    For Each pakEntry As CPAKEntry In pak.m_directory.Values
                        If pakEntry.m_name.ToLower.StartsWith("sound/") AndAlso pakEntry.m_name.ToLower.EndsWith(".wav") Then
                            AddSound(pakEntry.m_name.Substring(6), pakEntry.m_name, index)
                        End If
                    Next

                Case Else
                    sError = "Unknown kind of archive: " & fileName
                    Return False
            End Select
        Next

        Return True
    End Function

    Private Shared Sub AddMaterial(ByVal name As String, ByVal sourceFileIndex As Integer, ByVal width As Integer, ByVal height As Integer, ByVal firstDataBlockIndex As Integer)
        Dim key As String = name.ToLower
        If m_materials.ContainsKey(key) Then
            Exit Sub
        End If
        Dim material As New CMaterialLibraryEntry
        material.m_name = name
        material.m_sourceFileIndex = sourceFileIndex
        material.m_width = width
        material.m_height = height
        material.m_firstDataBlockIndex = firstDataBlockIndex
        m_materials.Add(key, material)
    End Sub

    Private Shared Sub AddSound(ByVal key As String, ByVal name As String, ByVal sourceFileIndex As Integer)
        key = key.ToLower
        If m_sounds.ContainsKey(key) Then
            Exit Sub
        End If
        Dim sound As New CSoundLibraryEntry
        sound.m_name = name
        sound.m_sourceFileIndex = sourceFileIndex
        m_sounds.Add(key, sound)
    End Sub

    ''' <summary>
    ''' Turns a caller's name into a library key: lower case, forward slashes.
    ''' </summary>
    Private Shared Function f_Key(ByVal name As String) As String
        Return name.Replace("\", "/").ToLower
    End Function

    ''' <summary>
    ''' The library's record of a model ("models/.../x.mdl"), or Nothing.
    ''' </summary>
    Public Shared Function GetModelLibraryEntry(ByVal name As String) As CModelLibraryEntry
        Dim entry As CModelLibraryEntry = Nothing
        If name IsNot Nothing AndAlso m_models.TryGetValue(f_Key(name), entry) Then
            Return entry
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A material's record with its width and height, or Nothing when the library lacks it.
    ''' </summary>
    Public Shared Function f_GetMaterial(ByVal name As String) As CMaterialLibraryEntry
        Dim material As CMaterialLibraryEntry = Nothing
        If name Is Nothing OrElse Not m_materials.TryGetValue(f_Key(name), material) Then
            Return Nothing
        End If
        ' An archive's material learns its size from its texture header on first use.
        If material.m_width = 0 AndAlso TypeOf m_sourceFiles(material.m_sourceFileIndex) Is CUtilityGCF Then
            CType(m_sourceFiles(material.m_sourceFileIndex), CUtilityGCF).FillVTFData(material)
        End If
        Return material
    End Function

    ''' <summary>
    ''' The bytes of a sound given by its path under sound/ (a leading slash or backslash is
    ''' allowed), or Nothing when the library lacks it.
    ''' </summary>
    Public Shared Function GetSoundMemoryStream(ByVal path As String) As MemoryStream
        Dim sound As CSoundLibraryEntry = Nothing
        If path Is Nothing OrElse Not m_sounds.TryGetValue(f_Key(path).TrimStart("/"c), sound) Then
            Return Nothing
        End If
        Dim source As Object = m_sourceFiles(sound.m_sourceFileIndex)
        If TypeOf source Is CUtilityGCF Then
            Return CType(source, CUtilityGCF).GetMemoryStreamFromFileName(sound.m_name)
        End If
        Return CType(source, CUtilityPAK).GetMemoryStreamFromFileName(sound.m_name)
    End Function

    ''' <summary>
    ''' A new model of type Mesh, with one subset, material and texture per texture of the model
    ''' file. The files are parsed on the model's first use. On failure sError says why and Nothing
    ''' comes back; on success sError is emptied. flags (ECullBackFaces, EAnimationBuildingMethod)
    ''' make no difference to the mesh.
    ''' </summary>
    Public Shared Function CreateNewModelByName(ByVal name As String, ByVal flags As Integer, ByVal device As Device, ByRef sError As String) As CModel
        Dim entry As CModelLibraryEntry = GetModelLibraryEntry(name)
        If entry Is Nothing Then
            sError = "Model not found: " & If(name, "(no name)")
            Return Nothing
        End If

        Try
            If Not entry.m_bVerticesLoaded Then
                LoadModelEntry(entry)
            End If

            Dim model As New CModel(entry.m_name)
            With model
                .m_type = EModelType.Mesh
                .m_boundingRadius = entry.m_boundingRadius
                .m_center = entry.m_center
                .m_bbMin = entry.m_bbMin
                .m_bbMax = entry.m_bbMax
                .m_rotationQuaternion = entry.m_rotationQuaternion

                .m_Mesh = New Mesh(entry.m_VTXIndices.Length \ 3, entry.m_VTXVertices.Length, MeshFlags.Managed, CustomVertex.PositionNormalTextured.Format, device)
                .m_Mesh.SetVertexBufferData(entry.m_VTXVertices, LockFlags.None)
                .m_Mesh.SetIndexBufferData(entry.m_VTXIndices, LockFlags.None)
                .m_Mesh.SetAttributeTable(entry.m_attributeTable.ToArray)

                For Each textureName As String In entry.m_textureNames
                    Dim material As New Material
                    material.Diffuse = Color.White
                    material.Ambient = Color.White
                    .m_Materials.Add(material)
                    .m_Textures.Add(f_CreateTexture(textureName, device))
                Next
            End With
            sError = ""
            Return model
        Catch ex As Exception
            sError = name & ": " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The material's texture from its DXT data, or Nothing when the library lacks it. The name
    ''' is the material's path under materials/, as a model or a map face gives it.
    ''' </summary>
    Public Shared Function f_CreateTexture(ByVal materialName As String, ByVal device As Device) As Texture
        Dim material As CMaterialLibraryEntry = Nothing
        If Not m_materials.TryGetValue(f_Key(materialName), material) OrElse Not TypeOf m_sourceFiles(material.m_sourceFileIndex) Is CUtilityGCF Then
            Return Nothing
        End If
        Dim stream As MemoryStream = CType(m_sourceFiles(material.m_sourceFileIndex), CUtilityGCF).GetDDSMemoryStream(material)
        If stream Is Nothing Then
            Return Nothing
        End If
        Try
            Return TextureLoader.FromStream(device, stream)
        Finally
            stream.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fills the entry from the model's .mdl, .vvd and .dx80.vtx files: the root level of detail
    ''' of the first model of each body part, with the vertices of each texture kept together and
    ''' one attribute range per texture. Throws when a file is missing or cut short.
    ''' </summary>
    Private Shared Sub LoadModelEntry(ByVal entry As CModelLibraryEntry)
        Dim gcf As CUtilityGCF = CType(m_sourceFiles(entry.m_sourceFileIndex), CUtilityGCF)
        Dim baseName As String = entry.m_name.Substring(0, entry.m_name.Length - 4)
        Dim mdl As BinaryReader = f_OpenFile(gcf, entry.m_name)
        Dim vvd As BinaryReader = f_OpenFile(gcf, baseName & ".vvd")
        Dim vtx As BinaryReader = f_OpenFile(gcf, baseName & ".dx80.vtx")
        Dim i As Integer

        Try
            ' VVD: the vertices of the root level of detail, through the fixup table when there is
            ' one.
            vvd.BaseStream.Position = 16
            Dim numVertices As Integer = vvd.ReadInt32
            vvd.BaseStream.Position = 48
            Dim numFixups As Integer = vvd.ReadInt32
            Dim fixupTableStart As Integer = vvd.ReadInt32
            Dim vertexDataStart As Integer = vvd.ReadInt32
            Dim rawVertices As New List(Of MDLVertex_t)
            If numFixups = 0 Then
                vvd.BaseStream.Position = vertexDataStart
                For i = 0 To numVertices - 1
                    rawVertices.Add(f_ReadVertex(vvd))
                Next
            Else
                For i = 0 To numFixups - 1
                    ' Every fixup's level is at least the root's, so all of them count.
                    vvd.BaseStream.Position = fixupTableStart + i * 12 + 4
                    Dim sourceVertex As Integer = vvd.ReadInt32
                    Dim count As Integer = vvd.ReadInt32
                    vvd.BaseStream.Position = vertexDataStart + sourceVertex * C_MDLVERTEX_SIZE
                    For j As Integer = 0 To count - 1
                        rawVertices.Add(f_ReadVertex(vvd))
                    Next
                Next
            End If
            entry.m_rawVertices = rawVertices.ToArray
            entry.m_numVertices = rawVertices.Count

            ' MDL: textures, their folders, skin family 0 and body parts.
            mdl.BaseStream.Position = 204
            Dim numTextures As Integer = mdl.ReadInt32
            Dim textureIndex As Integer = mdl.ReadInt32
            Dim numCdTextures As Integer = mdl.ReadInt32
            Dim cdTextureIndex As Integer = mdl.ReadInt32
            Dim numSkinRef As Integer = mdl.ReadInt32
            Dim numSkinFamilies As Integer = mdl.ReadInt32
            Dim skinIndex As Integer = mdl.ReadInt32
            Dim numBodyParts As Integer = mdl.ReadInt32
            Dim bodyPartIndex As Integer = mdl.ReadInt32

            Dim folders As New List(Of String)
            For i = 0 To numCdTextures - 1
                mdl.BaseStream.Position = cdTextureIndex + i * 4
                folders.Add(f_ReadString(mdl, mdl.ReadInt32))
            Next
            folders.Add("")
            entry.m_textureNames.Clear()
            For i = 0 To numTextures - 1
                mdl.BaseStream.Position = textureIndex + i * C_MDLTEXTURE_SIZE
                Dim textureName As String = f_ReadString(mdl, textureIndex + i * C_MDLTEXTURE_SIZE + mdl.ReadInt32)
                ' The material is the texture name under the first of the model's folders that
                ' holds it.
                Dim materialName As String = f_Key(folders(0) & textureName)
                For Each folder As String In folders
                    If m_materials.ContainsKey(f_Key(folder & textureName)) Then
                        materialName = f_Key(folder & textureName)
                        Exit For
                    End If
                Next
                entry.m_textureNames.Add(materialName)
            Next
            Dim skinRefs(numSkinRef - 1) As Integer
            mdl.BaseStream.Position = skinIndex
            For i = 0 To numSkinRef - 1
                skinRefs(i) = mdl.ReadInt16
            Next

            ' VTX and MDL list the same body parts, models and meshes in the same order.
            vtx.BaseStream.Position = 28
            Dim vtxNumBodyParts As Integer = vtx.ReadInt32
            Dim vtxBodyPartOffset As Integer = vtx.ReadInt32

            Dim meshTextures As New List(Of Integer)
            Dim meshVertices As New List(Of List(Of Integer))
            Dim meshTriangles As New List(Of List(Of Integer))
            entry.m_numMeshes = 0
            For bodyPart As Integer = 0 To Math.Min(numBodyParts, vtxNumBodyParts) - 1
                Dim mdlBodyPart As Integer = bodyPartIndex + bodyPart * C_MDLBODYPART_SIZE
                mdl.BaseStream.Position = mdlBodyPart + 4
                Dim numModels As Integer = mdl.ReadInt32
                mdl.BaseStream.Position = mdlBodyPart + 12
                Dim mdlModel As Integer = mdlBodyPart + mdl.ReadInt32
                If numModels = 0 Then
                    Continue For
                End If
                mdl.BaseStream.Position = mdlModel + 72
                Dim numMeshes As Integer = mdl.ReadInt32
                Dim meshIndex As Integer = mdl.ReadInt32
                mdl.BaseStream.Position = mdlModel + 84
                Dim modelFirstVertex As Integer = mdl.ReadInt32 \ C_MDLVERTEX_SIZE

                Dim vtxBodyPart As Integer = vtxBodyPartOffset + bodyPart * C_VTXBODYPART_SIZE
                vtx.BaseStream.Position = vtxBodyPart + 4
                Dim vtxModel As Integer = vtxBodyPart + vtx.ReadInt32
                vtx.BaseStream.Position = vtxModel + 4
                Dim vtxLod As Integer = vtxModel + vtx.ReadInt32
                vtx.BaseStream.Position = vtxLod + 4
                Dim vtxMeshOffset As Integer = vtxLod + vtx.ReadInt32

                For meshNumber As Integer = 0 To numMeshes - 1
                    mdl.BaseStream.Position = mdlModel + meshIndex + meshNumber * C_MDLMESH_SIZE
                    Dim skinRef As Integer = mdl.ReadInt32
                    mdl.BaseStream.Position = mdlModel + meshIndex + meshNumber * C_MDLMESH_SIZE + 12
                    Dim meshFirstVertex As Integer = modelFirstVertex + mdl.ReadInt32

                    Dim vertexList As New List(Of Integer)
                    Dim triangleList As New List(Of Integer)
                    Dim vtxMesh As Integer = vtxMeshOffset + meshNumber * C_VTXMESH_SIZE
                    vtx.BaseStream.Position = vtxMesh
                    Dim numStripGroups As Integer = vtx.ReadInt32
                    Dim stripGroupOffset As Integer = vtxMesh + vtx.ReadInt32
                    For stripGroup As Integer = 0 To numStripGroups - 1
                        Dim groupStart As Integer = stripGroupOffset + stripGroup * C_VTXSTRIPGROUP_SIZE
                        vtx.BaseStream.Position = groupStart
                        Dim numGroupVerts As Integer = vtx.ReadInt32
                        Dim groupVertOffset As Integer = vtx.ReadInt32
                        vtx.ReadInt32()
                        Dim groupIndexOffset As Integer = vtx.ReadInt32
                        Dim numStrips As Integer = vtx.ReadInt32
                        Dim groupStripOffset As Integer = vtx.ReadInt32

                        ' The group's vertices point at the mesh's vertices in the VVD.
                        Dim groupFirst As Integer = vertexList.Count
                        For vertex As Integer = 0 To numGroupVerts - 1
                            vtx.BaseStream.Position = groupStart + groupVertOffset + vertex * C_VTXVERTEX_SIZE + 4
                            vertexList.Add(meshFirstVertex + vtx.ReadUInt16)
                        Next

                        For strip As Integer = 0 To numStrips - 1
                            vtx.BaseStream.Position = groupStart + groupStripOffset + strip * C_VTXSTRIP_SIZE
                            Dim numIndices As Integer = vtx.ReadInt32
                            Dim stripIndexOffset As Integer = vtx.ReadInt32
                            vtx.BaseStream.Position = groupStart + groupStripOffset + strip * C_VTXSTRIP_SIZE + 18
                            Dim stripFlags As Byte = vtx.ReadByte
                            Dim indices(numIndices - 1) As Integer
                            vtx.BaseStream.Position = groupStart + groupIndexOffset + stripIndexOffset * 2
                            For index As Integer = 0 To numIndices - 1
                                indices(index) = groupFirst + vtx.ReadUInt16
                            Next
                            If (stripFlags And 2) <> 0 Then
                                ' A triangle strip: every other triangle turns the other way.
                                For index As Integer = 0 To numIndices - 3
                                    Dim a As Integer = indices(index)
                                    Dim b As Integer = indices(index + 1)
                                    Dim c As Integer = indices(index + 2)
                                    If a <> b AndAlso b <> c AndAlso a <> c Then
                                        If index Mod 2 = 0 Then
                                            triangleList.AddRange(New Integer() {a, b, c})
                                        Else
                                            triangleList.AddRange(New Integer() {b, a, c})
                                        End If
                                    End If
                                Next
                            Else
                                triangleList.AddRange(indices)
                            End If
                        Next
                    Next

                    meshTextures.Add(If(skinRef < numSkinRef, skinRefs(skinRef), skinRef))
                    meshVertices.Add(vertexList)
                    meshTriangles.Add(triangleList)
                    entry.m_numMeshes += 1
                Next
            Next

            ' One vertex and index run per texture, in texture order, so that subset i is texture i.
            Dim vertices As New List(Of CustomVertex.PositionNormalTextured)
            Dim indexList As New List(Of Short)
            entry.m_attributeTable.Clear()
            For textureNumber As Integer = 0 To numTextures - 1
                Dim range As New AttributeRange
                range.AttributeId = textureNumber
                range.FaceStart = indexList.Count \ 3
                range.VertexStart = vertices.Count
                For meshNumber As Integer = 0 To meshTextures.Count - 1
                    If meshTextures(meshNumber) = textureNumber Then
                        Dim first As Integer = vertices.Count
                        For Each rawIndex As Integer In meshVertices(meshNumber)
                            Dim raw As MDLVertex_t = entry.m_rawVertices(rawIndex)
                            vertices.Add(New CustomVertex.PositionNormalTextured(raw.position, raw.normal, raw.texCoords.X, raw.texCoords.Y))
                        Next
                        For Each index As Integer In meshTriangles(meshNumber)
                            ' 16-bit indices: values above 32767 are stored with their sign bit set.
                            indexList.Add(CShort(If(first + index > Short.MaxValue, first + index - 65536, first + index)))
                        Next
                    End If
                Next
                range.FaceCount = indexList.Count \ 3 - range.FaceStart
                range.VertexCount = vertices.Count - range.VertexStart
                entry.m_attributeTable.Add(range)
            Next
            If indexList.Count = 0 Then
                Throw New InvalidDataException("The model has no triangles.")
            End If
            If vertices.Count > 65535 Then
                Throw New InvalidDataException("The model has too many vertices for 16-bit indices.")
            End If
            entry.m_VTXVertices = vertices.ToArray
            entry.m_VTXIndices = indexList.ToArray

            ' Bounds of the vertices drawn; the sphere is centred in the box.
            Dim bbMin As Vector3 = vertices(0).Position
            Dim bbMax As Vector3 = vertices(0).Position
            For Each vertex As CustomVertex.PositionNormalTextured In vertices
                bbMin.X = Math.Min(bbMin.X, vertex.Position.X)
                bbMin.Y = Math.Min(bbMin.Y, vertex.Position.Y)
                bbMin.Z = Math.Min(bbMin.Z, vertex.Position.Z)
                bbMax.X = Math.Max(bbMax.X, vertex.Position.X)
                bbMax.Y = Math.Max(bbMax.Y, vertex.Position.Y)
                bbMax.Z = Math.Max(bbMax.Z, vertex.Position.Z)
            Next
            entry.m_bbMin = bbMin
            entry.m_bbMax = bbMax
            entry.m_center = New Vector3((bbMin.X + bbMax.X) / 2, (bbMin.Y + bbMax.Y) / 2, (bbMin.Z + bbMax.Z) / 2)
            entry.m_boundingRadius = 0
            For Each vertex As CustomVertex.PositionNormalTextured In vertices
                entry.m_boundingRadius = Math.Max(entry.m_boundingRadius, Vector3.Subtract(vertex.Position, entry.m_center).Length)
            Next
            ' The models are used as they lie in their files (Z up).
            entry.m_rotationQuaternion = Quaternion.Identity
            entry.m_bVerticesLoaded = True
        Finally
            mdl.Close()
            vvd.Close()
            vtx.Close()
        End Try
    End Sub

    Private Shared Function f_OpenFile(ByVal gcf As CUtilityGCF, ByVal fileName As String) As BinaryReader
        Dim stream As MemoryStream = gcf.GetMemoryStreamFromFileName(fileName)
        If stream Is Nothing Then
            Throw New FileNotFoundException("Missing " & fileName)
        End If
        Return New BinaryReader(stream)
    End Function

    ''' <summary>
    ''' Reads one 48-byte vertex record: three bone weights, three bone indices, the bone count,
    ''' position, normal and texture coordinates.
    ''' </summary>
    Private Shared Function f_ReadVertex(ByVal reader As BinaryReader) As MDLVertex_t
        Dim vertex As New MDLVertex_t
        vertex.weight0 = reader.ReadSingle
        vertex.weight1 = reader.ReadSingle
        vertex.weight2 = reader.ReadSingle
        vertex.bone0 = reader.ReadByte
        vertex.bone1 = reader.ReadByte
        vertex.bone2 = reader.ReadByte
        vertex.numBones = reader.ReadByte
        vertex.position = New Vector3(reader.ReadSingle, reader.ReadSingle, reader.ReadSingle)
        vertex.normal = New Vector3(reader.ReadSingle, reader.ReadSingle, reader.ReadSingle)
        vertex.texCoords = New Vector2(reader.ReadSingle, reader.ReadSingle)
        Return vertex
    End Function

    ''' <summary>
    ''' The zero-terminated text at the given place in the file.
    ''' </summary>
    Private Shared Function f_ReadString(ByVal reader As BinaryReader, ByVal offset As Integer) As String
        reader.BaseStream.Position = offset
        Dim text As New System.Text.StringBuilder
        Dim character As Byte = reader.ReadByte
        While character <> 0
            text.Append(Chr(character))
            character = reader.ReadByte
        End While
        Return text.ToString
    End Function

End Class
