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
    Private Const C_VERTEXCOUNT As Integer = 24
    Private Const C_INDEXCOUNT As Integer = 36

    ''' <summary>
    ''' The model's one material: "models/dir/name" for "models/dir/name.mdl", split as the .mdl
    ''' stores it into a folder (cdtexture) and a texture name.
    ''' </summary>
    Public Shared Sub MaterialOf(ByVal modelPath As String, ByRef folder As String, ByRef textureName As String)
        Dim slash As Integer = modelPath.LastIndexOf("/"c)
        folder = modelPath.Substring(0, slash + 1)
        textureName = Path.GetFileNameWithoutExtension(modelPath.Substring(slash + 1))
    End Sub

    Public Shared Function MaterialName(ByVal modelPath As String) As String
        Dim folder As String = Nothing
        Dim textureName As String = Nothing
        MaterialOf(modelPath, folder, textureName)
        Return folder & textureName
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
    Private Shared Function BoxVertices(ByVal size() As Single) As BoxVertex()
        Dim h() As Single = {size(0) / 2, size(1) / 2, size(2) / 2}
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
                bv.pos = New Single(2) {}
                bv.normal = New Single(2) {}
                bv.tangent = New Single(3) {}
                bv.pos(n) = sign * h(n)
                bv.pos(ua) = corners(c, 0) * h(ua)
                bv.pos(va) = corners(c, 1) * h(va)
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
    ''' studiohdr_t (version 44) with one bone, one body part holding one model with one mesh,
    ''' one texture in one folder and a one-entry skin table; offsets are from the header except
    ''' where a structure's own offsets are relative to itself.
    ''' </summary>
    Public Shared Function BuildMDL(ByVal box As CMediaList.CBoxModel) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        Dim sx As Single = box.m_size(0) / 2, sy As Single = box.m_size(1) / 2, sz As Single = box.m_size(2) / 2
        Dim radius As Single = CSng(Math.Sqrt(sx * sx + sy * sy + sz * sz))
        Dim folder As String = Nothing
        Dim textureName As String = Nothing
        MaterialOf(box.m_path, folder, textureName)

        Dim boneAt As Integer = C_MDLHEADERSIZE
        Dim bodyPartAt As Integer = boneAt + C_BONESIZE
        Dim modelAt As Integer = bodyPartAt + C_BODYPARTSIZE
        Dim meshAt As Integer = modelAt + C_MODELSIZE
        Dim textureAt As Integer = meshAt + C_MESHSIZE
        Dim cdTextureAt As Integer = textureAt + C_TEXTURESIZE
        Dim skinAt As Integer = cdTextureAt + 4
        Dim stringsAt As Integer = skinAt + 4

        ' header
        bw.Write(Encoding.ASCII.GetBytes("IDST"))
        bw.Write(44)
        bw.Write(Checksum(box.m_path))
        WriteFixedString(bw, box.m_path.Substring("models/".Length), 64)
        bw.Write(0)                                 ' length, patched below
        WriteVector(bw, 0, 0, 0)                    ' eyeposition
        WriteVector(bw, 0, 0, 0)                    ' illumposition
        WriteVector(bw, -sx, -sy, -sz)              ' hull_min
        WriteVector(bw, sx, sy, sz)                 ' hull_max
        WriteVector(bw, -sx, -sy, -sz)              ' view_bbmin
        WriteVector(bw, sx, sy, sz)                 ' view_bbmax
        bw.Write(0)                                 ' flags
        bw.Write(1) : bw.Write(boneAt)              ' bones
        bw.Write(0) : bw.Write(0)                   ' bone controllers
        bw.Write(0) : bw.Write(0)                   ' hitbox sets
        bw.Write(0) : bw.Write(0)                   ' local animations
        bw.Write(0) : bw.Write(0)                   ' local sequences
        bw.Write(0) : bw.Write(0)                   ' activitylistversion, eventsindexed
        bw.Write(1) : bw.Write(textureAt)           ' textures
        bw.Write(1) : bw.Write(cdTextureAt)         ' cdtextures
        bw.Write(1) : bw.Write(1) : bw.Write(skinAt) ' numskinref, numskinfamilies, skinindex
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
        WriteFixedString(bw, textureName, 64)
        bw.Write(0)                                 ' type
        bw.Write(radius)                            ' boundingradius
        bw.Write(1) : bw.Write(meshAt - modelAt)    ' meshes
        bw.Write(C_VERTEXCOUNT)                     ' numvertices
        bw.Write(0)                                 ' vertexindex (bytes into the .vvd's vertices)
        bw.Write(0)                                 ' tangentsindex
        bw.Write(0) : bw.Write(0)                   ' attachments
        bw.Write(0) : bw.Write(0)                   ' eyeballs
        bw.Write(0) : bw.Write(0)                   ' vertexdata (run-time pointers)
        For i As Integer = 1 To 8 : bw.Write(0) : Next

        ' mesh
        bw.Write(0)                                 ' material (skin reference)
        bw.Write(modelAt - meshAt)                  ' modelindex
        bw.Write(C_VERTEXCOUNT)                     ' numvertices
        bw.Write(0)                                 ' vertexoffset
        bw.Write(0) : bw.Write(0)                   ' flexes
        bw.Write(0) : bw.Write(0)                   ' materialtype, materialparam
        bw.Write(0)                                 ' meshid
        WriteVector(bw, 0, 0, 0)                    ' center
        bw.Write(0)                                 ' vertexdata: model vertex data pointer
        For i As Integer = 1 To 8 : bw.Write(C_VERTEXCOUNT) : Next ' numLODVertexes
        For i As Integer = 1 To 8 : bw.Write(0) : Next

        ' texture
        bw.Write(0)                                 ' sznameindex, patched below
        For i As Integer = 1 To 15 : bw.Write(0) : Next

        ' cdtexture offsets, skin table
        bw.Write(0)                                 ' patched below
        bw.Write(CShort(0))
        bw.Write(CShort(0))

        ' strings
        Dim boneNameAt As Integer = WriteString(bw, "static_prop")
        Dim surfacePropAt As Integer = WriteString(bw, "default")
        Dim bodyPartNameAt As Integer = WriteString(bw, "studio")
        Dim textureNameAt As Integer = WriteString(bw, textureName)
        Dim folderAt As Integer = WriteString(bw, folder)

        PatchInt(bw, 76, CInt(ms.Length))
        PatchInt(bw, 308, surfacePropAt)
        PatchInt(bw, boneAt, boneNameAt - boneAt)
        PatchInt(bw, boneAt + 176, surfacePropAt - boneAt)
        PatchInt(bw, bodyPartAt, bodyPartNameAt - bodyPartAt)
        PatchInt(bw, textureAt, textureNameAt - textureAt)
        PatchInt(bw, cdTextureAt, folderAt)
        bw.Flush()
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' vertexFileHeader_t (version 4), then 24 mstudiovertex_t records of 48 bytes (bone
    ''' weights, position, normal, texture coordinates), then one tangent per vertex.
    ''' </summary>
    Public Shared Function BuildVVD(ByVal box As CMediaList.CBoxModel) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        Dim verts() As BoxVertex = BoxVertices(box.m_size)

        bw.Write(Encoding.ASCII.GetBytes("IDSV"))
        bw.Write(4)
        bw.Write(Checksum(box.m_path))
        bw.Write(1)                                 ' numLODs
        For i As Integer = 1 To 8 : bw.Write(C_VERTEXCOUNT) : Next
        bw.Write(0)                                 ' numFixups
        bw.Write(C_VVDHEADERSIZE)                   ' fixupTableStart
        bw.Write(C_VVDHEADERSIZE)                   ' vertexDataStart
        bw.Write(C_VVDHEADERSIZE + C_VERTEXCOUNT * C_VERTEXSIZE) ' tangentDataStart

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
    ''' FileHeader_t (version 7, packed to 1 byte), one body part, model and LOD, one mesh with
    ''' one strip group: 24 Vertex_t records (9 bytes, origMeshVertID into the mesh's .vvd
    ''' vertices), 36 16-bit indices into those, and one triangle-list strip. Offsets are
    ''' relative to the structure that holds them.
    ''' </summary>
    Public Shared Function BuildVTX(ByVal box As CMediaList.CBoxModel) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        Dim indices() As Short = BoxIndices()

        Const headerSize As Integer = 36
        Const bodyPartAt As Integer = headerSize
        Const modelAt As Integer = bodyPartAt + 8
        Const lodAt As Integer = modelAt + 8
        Const meshAt As Integer = lodAt + 12
        Const stripGroupAt As Integer = meshAt + 9
        Const vertsAt As Integer = stripGroupAt + 25
        Const indicesAt As Integer = vertsAt + C_VERTEXCOUNT * 9
        Const stripAt As Integer = indicesAt + C_INDEXCOUNT * 2
        Const replacementsAt As Integer = stripAt + 27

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
        bw.Write(1) : bw.Write(meshAt - lodAt) : bw.Write(0.0F) ' meshes, switchPoint
        bw.Write(1) : bw.Write(stripGroupAt - meshAt) : bw.Write(CByte(0))

        bw.Write(C_VERTEXCOUNT) : bw.Write(vertsAt - stripGroupAt)
        bw.Write(C_INDEXCOUNT) : bw.Write(indicesAt - stripGroupAt)
        bw.Write(1) : bw.Write(stripAt - stripGroupAt)
        bw.Write(CByte(0))                          ' flags

        For i As Integer = 0 To C_VERTEXCOUNT - 1
            bw.Write(CByte(0)) : bw.Write(CByte(1)) : bw.Write(CByte(2)) ' boneWeightIndex
            bw.Write(CByte(1))                      ' numBones
            bw.Write(CUShort(i))                    ' origMeshVertID
            bw.Write(CByte(0)) : bw.Write(CByte(0)) : bw.Write(CByte(0)) ' boneID
        Next
        For Each i As Short In indices
            bw.Write(CUShort(i))
        Next

        bw.Write(C_INDEXCOUNT) : bw.Write(0)        ' indices of the strip group
        bw.Write(C_VERTEXCOUNT) : bw.Write(0)       ' vertices of the strip group
        bw.Write(CShort(1))                         ' numBones
        bw.Write(CByte(1))                          ' flags: triangle list
        bw.Write(0) : bw.Write(0)                   ' bone state changes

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
