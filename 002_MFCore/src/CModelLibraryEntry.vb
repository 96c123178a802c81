' Collects a model's triangles from text vertex lines and groups them by texture name, so that
' each group can be drawn as one run. AddRawTriangle parses three lines and reverses their order.
' It then appends the triangle to the group whose texture matches; when none matches, it creates a
' group with a start index and records its texture name. VertexCount sums three vertices per
' triangle across all groups, and CModel uses that count to size and fill its vertex buffer.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Public Class CModelLibraryEntry

    Public Sub New()
        m_bVerticesLoaded = False
        m_textureNames = New List(Of String)
        m_attributeTable = New List(Of AttributeRange)
    End Sub

   
   
    Friend m_name As String
    Friend m_sourceFileIndex As Integer ' Allows faster searches
    Friend m_bVerticesLoaded As Boolean
    Friend m_numVertices As Integer
    Friend m_textureNames As List(Of String)
    Friend m_boundingRadius As Single
    Friend m_center As Microsoft.DirectX.Vector3
    Friend m_bbMin As Microsoft.DirectX.Vector3
    Friend m_bbMax As Microsoft.DirectX.Vector3
    Friend m_rotationQuaternion As Microsoft.DirectX.Quaternion
    Friend m_rawVertices As MDLVertex_t()
    Friend m_VTXVertices As CustomVertex.PositionNormalTextured()
    Friend m_VTXIndices As Short()
    Friend m_numMeshes As Integer ' #meshes in array m_Meshes
    Friend m_attributeTable As List(Of AttributeRange)

    Public m_rawTriangleGroups As List(Of CModelLibraryEntry.RawTriangleGroup)

    Public ReadOnly Property VertexCount() As Integer
        Get
            ' Returns 0 when no triangle has been added yet; for example, groups of 2 and 5
            ' triangles give 21.
            Dim vCount As Integer = 0

            If Not (m_rawTriangleGroups Is Nothing) Then
                For Each rtg As RawTriangleGroup In m_rawTriangleGroups
                    vCount += (rtg.m_rawTriangles.Count * 3)
                Next
                Return vCount
            End If

            Return 0
            
        End Get
    End Property

    Public Sub AddRawTriangle(texName As String, lines As String())
        ' Create raw triangle and add to appropriate Triangle Group

        Dim v0 As CustomVertex.PositionNormalTextured = parse(lines(0))
        Dim v1 As CustomVertex.PositionNormalTextured = parse(lines(1))
        Dim v2 As CustomVertex.PositionNormalTextured = parse(lines(2))

        Dim rt As RawTriangle
        ' Storing v2, v1, v0 reverses the winding order of the three input lines.
        rt.vert0 = v2
        rt.vert1 = v1
        rt.vert2 = v0

        If (m_rawTriangleGroups Is Nothing) Then
            m_rawTriangleGroups = New List(Of RawTriangleGroup)
        End If


        ' Sums the vertices of the groups ahead of the match; for a new group that is every
        ' existing vertex, so groups of 2 and 1 triangles give start index 9.
        Dim nextStartIndex As Integer
        Dim createNew As Boolean
        createNew = True
        For Each rtg As RawTriangleGroup In m_rawTriangleGroups
            If (texName = rtg.m_textureName) Then
                ' Found matching texture
                createNew = False
                rtg.m_rawTriangles.Add(rt)
                Exit For
            End If
            nextStartIndex += rtg.m_rawTriangles.Count * 3
        Next
        If (createNew) Then
            ' Create new Raw Triangle Group
            Dim rtg As New RawTriangleGroup
            rtg.m_textureName = texName
            rtg.m_rawTriangles.Add(rt)
            rtg.m_startIndex = nextStartIndex
            m_rawTriangleGroups.Add(rtg)
            ' m_textureNames gains one name per new group, so its order matches
            ' m_rawTriangleGroups.
            m_textureNames.Add(texName)

        End If
    End Sub

    Private Function parse(line As String) As CustomVertex.PositionNormalTextured

        line = line.Trim()
        Dim parts As String(), pos As Vector3, normal As Vector3
        ' Split() breaks on each whitespace character, so runs of spaces would shift fields; field
        ' 0 is skipped, 1 to 3 are position, 4 to 6 normal, 7 and 8 texture coordinates.
        parts = line.Split()

        pos = New Microsoft.DirectX.Vector3(CSng(parts(1)), CSng(parts(2)), CSng(parts(3)))
        normal = New Microsoft.DirectX.Vector3(CSng(parts(4)), CSng(parts(5)), CSng(parts(6)))

        Dim u As Single, v As Single
        u = CSng(parts(7))
        ' V is flipped, so a stored 0.1 becomes 0.9.
        v = 1.0F - CSng(parts(8))

        Return New CustomVertex.PositionNormalTextured(pos, normal, u, v)

    End Function

    Public Class RawTriangleGroup
        Public m_textureName As String
        Public m_rawTriangles As New List(Of RawTriangle)
        ''' <summary>
        ''' Set only when the group is created; later triangles added to earlier groups don't change
        ''' it.
        ''' </summary>
        Public m_startIndex As Integer
    End Class

    Public Structure RawTriangle
        Public vert0 As CustomVertex.PositionNormalTextured
        Public vert1 As CustomVertex.PositionNormalTextured
        Public vert2 As CustomVertex.PositionNormalTextured
    End Structure

End Class
