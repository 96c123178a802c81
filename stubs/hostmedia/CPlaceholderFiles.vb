' Stands in for the host game's media files: builds a box-shaped model (.mdl version 44, .vvd
' version 4, .dx80.vtx version 7), a material (.vmt and a 4x4 DXT1 .vtf version 7.2), a silent
' PCM .wav and a silent .mp3, laid out as the formats' public descriptions give them.
Imports System.Text

Public Class CPlaceholderFiles

    Private Const C_MDLHEADERSIZE As Integer = 408
    Private Const C_BONESIZE As Integer = 216
    Private Const C_BODYPARTSIZE As Integer = 16
    Private Const C_MODELSIZE As Integer = 148
    Private Const C_MESHSIZE As Integer = 116
    Private Const C_TEXTURESIZE As Integer = 64
    Private Const C_VVDHEADERSIZE As Integer = 64
    Private Const C_VERTEXSIZE As Integer = 48
    Private Const C_VTXMESHSIZE As Integer = 9
    Private Const C_VTXSTRIPGROUPSIZE As Integer = 25
    Private Const C_VTXVERTEXSIZE As Integer = 9
    Private Const C_VTXSTRIPSIZE As Integer = 27
    ' per box: four vertices and two triangles on each face
    Private Const C_VERTEXCOUNT As Integer = 24
    Private Const C_INDEXCOUNT As Integer = 36

    ''' <summary>
    ''' The folder (cdtexture) of a model's textures: "models/dir/" for "models/dir/name.mdl".
    ''' </summary>
    Public Shared Function TextureFolder(ByVal modelPath As String) As String
        Return modelPath.Substring(0, modelPath.LastIndexOf("/"c) + 1)
    End Function

    ''' <summary>
    ''' The same number goes into the .mdl, .vvd and .vtx of one model, as the engine requires.
    ''' </summary>
    Private Shared Function Checksum(ByVal modelPath As String) As Integer
        Dim h As Long = 17
        For Each c As Char In modelPath
            h = (h * 31 + AscW(c)) And &H7FFFFFFFL
        Next
        Return CInt(h)
    End Function

    ' A box vertex as the .vvd stores it.
    Private Structure BoxVertex
        Public pos() As Single
        Public normal() As Single
        Public tangent() As Single
        Public u As Single
        Public v As Single
    End Structure

    ''' <summary>
    ''' Four vertices per face so each face has its own normal. Each face's two triangles (0 1 2,
    ''' 0 2 3) run clockwise when seen from outside the box, as front faces do for Direct3D.
    ''' </summary>
    Private Shared Function BoxVertices(ByVal part As CMediaList.CBoxPart) As BoxVertex()
        Dim center(2) As Single
        Dim h(2) As Single
        For a As Integer = 0 To 2
            center(a) = (part.m_min(a) + part.m_max(a)) / 2
            h(a) = (part.m_max(a) - part.m_min(a)) / 2
        Next
        Dim verts(C_VERTEXCOUNT - 1) As BoxVertex
        Dim corners(,) As Integer = {{-1, -1}, {1, -1}, {1, 1}, {-1, 1}}
        Dim uvs(,) As Single = {{0, 1}, {1, 1}, {1, 0}, {0, 0}}
        For f As Integer = 0 To 5
            Dim n As Integer = f \ 2
            Dim sign As Integer = If(f Mod 2 = 0, 1, -1)
            ' The face's U and V axes are picked so that U x V = -normal, which makes the corner
            ' order below clockwise from outside.
            Dim ua As Integer = (n + 1) Mod 3
            Dim va As Integer = (n + 2) Mod 3
            If sign = 1 Then
                Dim t As Integer = ua : ua = va : va = t
            End If
            For c As Integer = 0 To 3
                Dim bv As New BoxVertex
                bv.pos = CType(center.Clone(), Single())
                bv.normal = New Single(2) {}
                bv.tangent = New Single(3) {}
                bv.pos(n) += sign * h(n)
                bv.pos(ua) += corners(c, 0) * h(ua)
                bv.pos(va) += corners(c, 1) * h(va)
                bv.normal(n) = sign
                bv.tangent(ua) = 1
                bv.tangent(3) = 1
                bv.u = uvs(c, 0)
                bv.v = uvs(c, 1)
                verts(f * 4 + c) = bv
            Next
        Next
        Return verts
    End Function

    Private Shared Function BoxIndices() As Short()
        Dim idx(C_INDEXCOUNT - 1) As Short
        For f As Integer = 0 To 5
            Dim b As Integer = f * 4
            Dim tri() As Integer = {b, b + 1, b + 2, b, b + 2, b + 3}
            For k As Integer = 0 To 5
                idx(f * 6 + k) = CShort(tri(k))
            Next
        Next
        Return idx
    End Function

    Private Shared Sub WriteVector(ByVal bw As BinaryWriter, ByVal x As Single, ByVal y As Single, ByVal z As Single)
        bw.Write(x) : bw.Write(y) : bw.Write(z)
    End Sub

    Private Shared Sub WriteFixedString(ByVal bw As BinaryWriter, ByVal s As String, ByVal length As Integer)
        Dim b(length - 1) As Byte
        Dim src() As Byte = Encoding.ASCII.GetBytes(s)
        Array.Copy(src, b, Math.Min(src.Length, length - 1))
        bw.Write(b)
    End Sub

    Private Shared Function WriteString(ByVal bw As BinaryWriter, ByVal s As String) As Integer
        Dim at As Integer = CInt(bw.BaseStream.Position)
        bw.Write(Encoding.ASCII.GetBytes(s))
        bw.Write(CByte(0))
        Return at
    End Function

    Private Shared Sub PatchInt(ByVal bw As BinaryWriter, ByVal at As Integer, ByVal value As Integer)
        Dim here As Long = bw.BaseStream.Position
        bw.BaseStream.Position = at
        bw.Write(value)
        bw.BaseStream.Position = here
    End Sub

    ''' <summary>
    ''' studiohdr_t (version 44) with one bone and one body part holding one model, which has a
    ''' mesh per box; box i uses texture i (skin table 0, 1, ...), all in the model's folder.
    ''' Offsets are from the header except where a structure's own offsets are relative to
    ''' itself.
    ''' </summary>
    Public Shared Function BuildMDL(ByVal box As CMediaList.CBoxModel) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        Dim parts As Integer = box.m_parts.Count
        Dim bbMin() As Single = CType(box.m_parts(0).m_min.Clone(), Single())
        Dim bbMax() As Single = CType(box.m_parts(0).m_max.Clone(), Single())
        For Each part As CMediaList.CBoxPart In box.m_parts
            For a As Integer = 0 To 2
                bbMin(a) = Math.Min(bbMin(a), part.m_min(a))
                bbMax(a) = Math.Max(bbMax(a), part.m_max(a))
            Next
        Next
        Dim radius As Single = 0
        For Each corner As Single() In {bbMin, bbMax}
            radius = Math.Max(radius, CSng(Math.Sqrt(corner(0) ^ 2 + corner(1) ^ 2 + corner(2) ^ 2)))
        Next

        Dim boneAt As Integer = C_MDLHEADERSIZE
        Dim bodyPartAt As Integer = boneAt + C_BONESIZE
        Dim modelAt As Integer = bodyPartAt + C_BODYPARTSIZE
        Dim meshAt As Integer = modelAt + C_MODELSIZE
        Dim textureAt As Integer = meshAt + C_MESHSIZE * parts
        Dim cdTextureAt As Integer = textureAt + C_TEXTURESIZE * parts
        Dim skinAt As Integer = cdTextureAt + 4

        ' header
        bw.Write(Encoding.ASCII.GetBytes("IDST"))
        bw.Write(44)
        bw.Write(Checksum(box.m_path))
        WriteFixedString(bw, box.m_path.Substring("models/".Length), 64)
        bw.Write(0)                                 ' length, patched below
        WriteVector(bw, 0, 0, 0)                    ' eyeposition
        WriteVector(bw, 0, 0, 0)                    ' illumposition
        WriteVector(bw, bbMin(0), bbMin(1), bbMin(2)) ' hull_min
        WriteVector(bw, bbMax(0), bbMax(1), bbMax(2)) ' hull_max
        WriteVector(bw, bbMin(0), bbMin(1), bbMin(2)) ' view_bbmin
        WriteVector(bw, bbMax(0), bbMax(1), bbMax(2)) ' view_bbmax
        bw.Write(0)                                 ' flags
        bw.Write(1) : bw.Write(boneAt)              ' bones
        bw.Write(0) : bw.Write(0)                   ' bone controllers
        bw.Write(0) : bw.Write(0)                   ' hitbox sets
        bw.Write(0) : bw.Write(0)                   ' local animations
        bw.Write(0) : bw.Write(0)                   ' local sequences
        bw.Write(0) : bw.Write(0)                   ' activitylistversion, eventsindexed
        bw.Write(parts) : bw.Write(textureAt)       ' textures
        bw.Write(1) : bw.Write(cdTextureAt)         ' cdtextures
        bw.Write(parts) : bw.Write(1) : bw.Write(skinAt) ' numskinref, numskinfamilies, skinindex
        bw.Write(1) : bw.Write(bodyPartAt)          ' body parts
        While ms.Position < C_MDLHEADERSIZE
            bw.Write(0)                             ' attachments, nodes, flexes, ik, mouths, pose parameters...
        End While

        ' bone: static_prop, no parent, identity pose
        bw.Write(0)                                 ' sznameindex, patched below
        bw.Write(-1)                                ' parent
        For i As Integer = 1 To 6 : bw.Write(-1) : Next ' bonecontroller
        WriteVector(bw, 0, 0, 0)                    ' pos
        bw.Write(0.0F) : bw.Write(0.0F) : bw.Write(0.0F) : bw.Write(1.0F) ' quat
        WriteVector(bw, 0, 0, 0)                    ' rot
        WriteVector(bw, 0, 0, 0)                    ' posscale
        WriteVector(bw, 0, 0, 0)                    ' rotscale
        bw.Write(1.0F) : bw.Write(0.0F) : bw.Write(0.0F) : bw.Write(0.0F) ' poseToBone
        bw.Write(0.0F) : bw.Write(1.0F) : bw.Write(0.0F) : bw.Write(0.0F)
        bw.Write(0.0F) : bw.Write(0.0F) : bw.Write(1.0F) : bw.Write(0.0F)
        bw.Write(0.0F) : bw.Write(0.0F) : bw.Write(0.0F) : bw.Write(1.0F) ' qAlignment
        bw.Write(&H100)                             ' flags: used by vertices at LOD 0
        bw.Write(0) : bw.Write(0) : bw.Write(0)     ' proctype, procindex, physicsbone
        bw.Write(0)                                 ' surfacepropidx, patched below
        bw.Write(1)                                 ' contents: solid
        For i As Integer = 1 To 8 : bw.Write(0) : Next

        ' body part
        bw.Write(0)                                 ' sznameindex, patched below
        bw.Write(1)                                 ' nummodels
        bw.Write(1)                                 ' base
        bw.Write(modelAt - bodyPartAt)              ' modelindex

        ' model
        WriteFixedString(bw, Path.GetFileNameWithoutExtension(box.m_path), 64)
        bw.Write(0)                                 ' type
        bw.Write(radius)                            ' boundingradius
        bw.Write(parts) : bw.Write(meshAt - modelAt) ' meshes
        bw.Write(C_VERTEXCOUNT * parts)             ' numvertices
        bw.Write(0)                                 ' vertexindex (bytes into the .vvd's vertices)
        bw.Write(0)                                 ' tangentsindex
        bw.Write(0) : bw.Write(0)                   ' attachments
        bw.Write(0) : bw.Write(0)                   ' eyeballs
        bw.Write(0) : bw.Write(0)                   ' vertexdata (run-time pointers)
        For i As Integer = 1 To 8 : bw.Write(0) : Next

        ' meshes
        For m As Integer = 0 To parts - 1
            Dim part As CMediaList.CBoxPart = box.m_parts(m)
            bw.Write(m)                             ' material (skin reference)
            bw.Write(modelAt - (meshAt + m * C_MESHSIZE)) ' modelindex
            bw.Write(C_VERTEXCOUNT)                 ' numvertices
            bw.Write(C_VERTEXCOUNT * m)             ' vertexoffset, from the model's first vertex
            bw.Write(0) : bw.Write(0)               ' flexes
            bw.Write(0) : bw.Write(0)               ' materialtype, materialparam
            bw.Write(m)                             ' meshid
            WriteVector(bw, (part.m_min(0) + part.m_max(0)) / 2, (part.m_min(1) + part.m_max(1)) / 2, (part.m_min(2) + part.m_max(2)) / 2) ' center
            bw.Write(0)                             ' vertexdata: model vertex data pointer
            For i As Integer = 1 To 8 : bw.Write(C_VERTEXCOUNT) : Next ' numLODVertexes
            For i As Integer = 1 To 8 : bw.Write(0) : Next
        Next

        ' textures
        For m As Integer = 0 To parts - 1
            bw.Write(0)                             ' sznameindex, patched below
            For i As Integer = 1 To 15 : bw.Write(0) : Next
        Next

        ' cdtexture offsets, skin table
        bw.Write(0)                                 ' patched below
        For m As Integer = 0 To parts - 1
            bw.Write(CShort(m))
        Next
        While ms.Position Mod 4 <> 0
            bw.Write(CByte(0))
        End While

        ' strings
        Dim boneNameAt As Integer = WriteString(bw, "static_prop")
        Dim surfacePropAt As Integer = WriteString(bw, "default")
        Dim bodyPartNameAt As Integer = WriteString(bw, "studio")
        For m As Integer = 0 To parts - 1
            PatchInt(bw, textureAt + m * C_TEXTURESIZE, WriteString(bw, box.m_parts(m).m_textureName) - (textureAt + m * C_TEXTURESIZE))
        Next
        Dim folderAt As Integer = WriteString(bw, TextureFolder(box.m_path))

        PatchInt(bw, 76, CInt(ms.Length))
        PatchInt(bw, 308, surfacePropAt)
        PatchInt(bw, boneAt, boneNameAt - boneAt)
        PatchInt(bw, boneAt + 176, surfacePropAt - boneAt)
        PatchInt(bw, bodyPartAt, bodyPartNameAt - bodyPartAt)
        PatchInt(bw, cdTextureAt, folderAt)
        bw.Flush()
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' vertexFileHeader_t (version 4), then 24 mstudiovertex_t records of 48 bytes (bone
    ''' weights, position, normal, texture coordinates) per box, then one tangent per vertex.
    ''' </summary>
    Public Shared Function BuildVVD(ByVal box As CMediaList.CBoxModel) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        Dim verts As New List(Of BoxVertex)
        For Each part As CMediaList.CBoxPart In box.m_parts
            verts.AddRange(BoxVertices(part))
        Next

        bw.Write(Encoding.ASCII.GetBytes("IDSV"))
        bw.Write(4)
        bw.Write(Checksum(box.m_path))
        bw.Write(1)                                 ' numLODs
        For i As Integer = 1 To 8 : bw.Write(verts.Count) : Next ' numLODVertexes
        bw.Write(0)                                 ' numFixups
        bw.Write(C_VVDHEADERSIZE)                   ' fixupTableStart
        bw.Write(C_VVDHEADERSIZE)                   ' vertexDataStart
        bw.Write(C_VVDHEADERSIZE + verts.Count * C_VERTEXSIZE) ' tangentDataStart

        For Each bv As BoxVertex In verts
            bw.Write(1.0F) : bw.Write(0.0F) : bw.Write(0.0F) ' weights
            bw.Write(CByte(0)) : bw.Write(CByte(0)) : bw.Write(CByte(0)) ' bones
            bw.Write(CByte(1))                      ' numbones
            WriteVector(bw, bv.pos(0), bv.pos(1), bv.pos(2))
            WriteVector(bw, bv.normal(0), bv.normal(1), bv.normal(2))
            bw.Write(bv.u) : bw.Write(bv.v)
        Next
        For Each bv As BoxVertex In verts
            bw.Write(bv.tangent(0)) : bw.Write(bv.tangent(1)) : bw.Write(bv.tangent(2)) : bw.Write(bv.tangent(3))
        Next
        bw.Flush()
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' FileHeader_t (version 7, packed to 1 byte), one body part, model and LOD, and a mesh per
    ''' box with one strip group: 24 Vertex_t records (9 bytes, origMeshVertID into the mesh's
    ''' .vvd vertices), 36 16-bit indices into those, and one triangle-list strip. Offsets are
    ''' relative to the structure that holds them.
    ''' </summary>
    Public Shared Function BuildVTX(ByVal box As CMediaList.CBoxModel) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        Dim indices() As Short = BoxIndices()
        Dim parts As Integer = box.m_parts.Count

        Const bodyPartAt As Integer = 36
        Const modelAt As Integer = bodyPartAt + 8
        Const lodAt As Integer = modelAt + 8
        Const meshAt As Integer = lodAt + 12
        Dim stripGroupAt As Integer = meshAt + C_VTXMESHSIZE * parts
        ' each strip group's vertices, indices and strip follow the strip group headers
        Dim groupDataAt As Integer = stripGroupAt + C_VTXSTRIPGROUPSIZE * parts
        Const groupDataSize As Integer = C_VERTEXCOUNT * C_VTXVERTEXSIZE + C_INDEXCOUNT * 2 + C_VTXSTRIPSIZE
        Dim replacementsAt As Integer = groupDataAt + groupDataSize * parts

        bw.Write(7)                                 ' version
        bw.Write(24)                                ' vertCacheSize
        bw.Write(CUShort(53))                       ' maxBonesPerStrip
        bw.Write(CUShort(9))                        ' maxBonesPerTri
        bw.Write(3)                                 ' maxBonesPerVert
        bw.Write(Checksum(box.m_path))
        bw.Write(1)                                 ' numLODs
        bw.Write(replacementsAt)                    ' materialReplacementListOffset
        bw.Write(1) : bw.Write(bodyPartAt)          ' body parts

        bw.Write(1) : bw.Write(modelAt - bodyPartAt)
        bw.Write(1) : bw.Write(lodAt - modelAt)
        bw.Write(parts) : bw.Write(meshAt - lodAt) : bw.Write(0.0F) ' meshes, switchPoint
        For m As Integer = 0 To parts - 1
            Dim thisMesh As Integer = meshAt + m * C_VTXMESHSIZE
            bw.Write(1) : bw.Write(stripGroupAt + m * C_VTXSTRIPGROUPSIZE - thisMesh) : bw.Write(CByte(0))
        Next
        For m As Integer = 0 To parts - 1
            Dim thisGroup As Integer = stripGroupAt + m * C_VTXSTRIPGROUPSIZE
            Dim vertsAt As Integer = groupDataAt + m * groupDataSize
            Dim indicesAt As Integer = vertsAt + C_VERTEXCOUNT * C_VTXVERTEXSIZE
            Dim stripAt As Integer = indicesAt + C_INDEXCOUNT * 2
            bw.Write(C_VERTEXCOUNT) : bw.Write(vertsAt - thisGroup)
            bw.Write(C_INDEXCOUNT) : bw.Write(indicesAt - thisGroup)
            bw.Write(1) : bw.Write(stripAt - thisGroup)
            bw.Write(CByte(0))                      ' flags
        Next

        For m As Integer = 0 To parts - 1
            For i As Integer = 0 To C_VERTEXCOUNT - 1
                bw.Write(CByte(0)) : bw.Write(CByte(1)) : bw.Write(CByte(2)) ' boneWeightIndex
                bw.Write(CByte(1))                  ' numBones
                bw.Write(CUShort(i))                ' origMeshVertID
                bw.Write(CByte(0)) : bw.Write(CByte(0)) : bw.Write(CByte(0)) ' boneID
            Next
            For Each i As Short In indices
                bw.Write(CUShort(i))
            Next
            bw.Write(C_INDEXCOUNT) : bw.Write(0)    ' indices of the strip group
            bw.Write(C_VERTEXCOUNT) : bw.Write(0)   ' vertices of the strip group
            bw.Write(CShort(1))                     ' numBones
            bw.Write(CByte(1))                      ' flags: triangle list
            bw.Write(0) : bw.Write(0)               ' bone state changes
        Next

        bw.Write(0) : bw.Write(0)                   ' material replacements of the one LOD
        bw.Flush()
        Return ms.ToArray()
    End Function

    Public Shared Function BuildVMT(ByVal materialName As String) As Byte()
        Dim text As String = """VertexLitGeneric""" & vbCrLf & "{" & vbCrLf &
            vbTab & """$basetexture"" """ & materialName & """" & vbCrLf & "}" & vbCrLf
        Return Encoding.ASCII.GetBytes(text)
    End Function

    ''' <summary>
    ''' VTF 7.2: an 80-byte header, no low-resolution image, and one 4x4 DXT1 image of one flat
    ''' colour (a single 8-byte block with every pixel on colour 0).
    ''' </summary>
    Public Shared Function BuildVTF(ByVal color As Color) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        bw.Write(Encoding.ASCII.GetBytes("VTF"))
        bw.Write(CByte(0))
        bw.Write(7) : bw.Write(2)                   ' version 7.2
        bw.Write(80)                                ' headerSize
        bw.Write(CUShort(4)) : bw.Write(CUShort(4)) ' width, height
        bw.Write(&H300)                             ' flags: no mipmaps, no LOD
        bw.Write(CUShort(1)) : bw.Write(CUShort(0)) ' frames, firstFrame
        bw.Write(0)                                 ' padding
        WriteVector(bw, color.R / 255.0F, color.G / 255.0F, color.B / 255.0F) ' reflectivity
        bw.Write(0)                                 ' padding
        bw.Write(1.0F)                              ' bumpmapScale
        bw.Write(13)                                ' highResImageFormat: DXT1
        bw.Write(CByte(1))                          ' mipmapCount
        bw.Write(-1)                                ' lowResImageFormat: none
        bw.Write(CByte(0)) : bw.Write(CByte(0))     ' lowResImageWidth, lowResImageHeight
        bw.Write(CUShort(1))                        ' depth
        While ms.Position < 80
            bw.Write(CByte(0))
        End While

        Dim c565 As Integer = ((color.R >> 3) << 11) Or ((color.G >> 2) << 5) Or (color.B >> 3)
        bw.Write(CUShort(c565))                     ' colour 0
        bw.Write(CUShort(0))                        ' colour 1
        bw.Write(0)                                 ' every pixel index 0
        bw.Flush()
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' 0.2 s of silence: RIFF/WAVE, PCM, mono, 22050 Hz, 16 bits.
    ''' </summary>
    Public Shared Function BuildWAV() As Byte()
        Const rate As Integer = 22050
        Const dataSize As Integer = (rate \ 5) * 2
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        bw.Write(Encoding.ASCII.GetBytes("RIFF"))
        bw.Write(36 + dataSize)
        bw.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
        bw.Write(16)
        bw.Write(CShort(1))                         ' PCM
        bw.Write(CShort(1))                         ' channels
        bw.Write(rate)
        bw.Write(rate * 2)                          ' bytes per second
        bw.Write(CShort(2))                         ' block align
        bw.Write(CShort(16))                        ' bits per sample
        bw.Write(Encoding.ASCII.GetBytes("data"))
        bw.Write(dataSize)
        bw.Write(New Byte(dataSize - 1) {})
        bw.Flush()
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Four silent MPEG-1 Layer III frames (128 kbit/s, 44100 Hz, mono): a frame header and
    ''' zeroed side information and data, 417 bytes each.
    ''' </summary>
    Public Shared Function BuildMP3() As Byte()
        Dim ms As New MemoryStream
        For i As Integer = 1 To 4
            ms.Write(New Byte() {&HFF, &HFB, &H90, &HC4}, 0, 4)
            ms.Write(New Byte(412) {}, 0, 413)
        Next
        Return ms.ToArray()
    End Function

End Class
