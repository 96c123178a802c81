' Draws one model either as a Direct3D Mesh, one subset per material, or as a triangle list in a
' vertex buffer, one draw call per texture group. For the triangle path, CreateBuffer allocates
' the buffer from the library entry's vertex count and then runs the Created handler. The handler
' looks the entry up again by the stored model name, packs every group's triangles into the buffer
' and records each group's start index in m_offsets. Render and CalculateBoundingSphere read
' m_offsets and m_numVerts, so both need CreateBuffer to have run first.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Public Class CModel


    ''' <summary>
    ''' Declared WithEvents so the Created handler runs when this buffer raises Created, as well as
    ''' when CreateBuffer calls it directly.
    ''' </summary>
    Private WithEvents m_vertexBuffer As VertexBuffer
    ''' <summary>
    ''' Start vertex of each triangle group, in group order; Render derives each group's triangle
    ''' count from the gap to the next entry.
    ''' </summary>
    Private m_offsets As List(Of Integer)

    ''' <summary>
    ''' Count of vertices actually written by the Created handler; the last group's triangles run up
    ''' to this value.
    ''' </summary>
    Private m_numVerts As Integer
    Private m_modelName As String
    Public m_type As EModelType
    Public m_Mesh As Mesh
    Public m_Materials As New List(Of Microsoft.DirectX.Direct3D.Material)
    Public m_Textures As New List(Of Microsoft.DirectX.Direct3D.Texture)
    Public m_boundingRadius As Single
    Public m_center As Microsoft.DirectX.Vector3
    Public m_bbMin As Microsoft.DirectX.Vector3
    Public m_bbMax As Microsoft.DirectX.Vector3
    Public m_rotationQuaternion As Microsoft.DirectX.Quaternion


    Public Sub OnCreateDevice(ByRef device As Device)

    End Sub


    Public Sub OnDestroyDevice()

        If m_Textures IsNot Nothing Then
            For Each tex As Texture In m_Textures
                If Not (tex Is Nothing) Then
                    tex.Dispose()
                End If
            Next
        End If

        If Not (m_Mesh Is Nothing) Then
            m_Mesh.Dispose()
        End If

        If Not (m_vertexBuffer Is Nothing) Then
            m_vertexBuffer.Dispose()
        End If

    End Sub

    Public Sub OnLostDevice()

    End Sub

    Public Sub OnResetDevice(ByRef device As Device)

    End Sub

    Public Sub Render(ByRef device As Device, textured As Boolean)

        If (m_type = EModelType.Mesh) Then
            ' Subset i is drawn with texture i, so m_Textures needs at least as many entries as
            ' m_Materials.
            For matIdx As Integer = 0 To m_Materials.Count - 1
                If (textured) Then
                    device.SetTexture(0, m_Textures(matIdx))
                End If
                m_Mesh.DrawSubset(matIdx)
            Next
        ElseIf (m_type = EModelType.Triangles) Then

            device.VertexFormat = CustomVertex.PositionNormalTextured.Format
            device.SetStreamSource(0, m_vertexBuffer, 0)
            Dim numTriangles As Integer
            ' The group count comes from m_Textures, so it must hold one texture per entry of
            ' m_offsets, in the same order.
            Dim lastGroupIdx As Integer = m_Textures.Count - 1
            For groupIdx As Integer = 0 To lastGroupIdx
                ' Example: offsets {0, 12} and m_numVerts 30 give (12 - 0)/3 = 4 triangles for
                ' group 0 and (30 - 12)/3 = 6 for the last group.
                If (groupIdx = lastGroupIdx) Then
                    numTriangles = (m_numVerts - m_offsets(groupIdx)) / 3
                Else
                    numTriangles = (m_offsets(groupIdx + 1) - m_offsets(groupIdx)) / 3
                End If
                ' With textured False, whatever texture is already bound to stage 0 stays in
                ' effect.
                If (textured) Then
                    device.SetTexture(0, m_Textures(groupIdx))
                End If
                device.DrawPrimitives(PrimitiveType.TriangleList, m_offsets(groupIdx), numTriangles)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Draws the model with its textures.
    ''' </summary>
    Public Sub Render(ByRef device As Device)
        Render(device, True)
    End Sub

    Public Sub New(ByVal modelName As String)
        m_modelName = modelName
    End Sub




    Public Sub CreateBuffer(mle As CModelLibraryEntry, ByRef dev As Device)

        If Not (m_vertexBuffer Is Nothing) Then
            m_vertexBuffer.Dispose()
            m_vertexBuffer = Nothing
        End If

        ' Not write-only, since CalculateBoundingSphere reads the vertices back.
        m_vertexBuffer = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), mle.VertexCount _
                                  , dev, Usage.None, CustomVertex.PositionNormalTextured.Format, Pool.Default)

        ' Fills the new buffer immediately; the handler fetches its own entry by m_modelName
        ' rather than using mle.
        m_vertexBuffer_Created(Nothing, Nothing)
    End Sub

    Private Sub m_vertexBuffer_Created(sender As Object, e As System.EventArgs) Handles m_vertexBuffer.Created

        Dim mle As CModelLibraryEntry = CMediaLibrary.GetModelLibraryEntry(m_modelName)
        ' Offsets and materials are rebuilt from scratch, so repeated calls don't accumulate
        ' entries; one default Material is added per group.
        m_offsets = New List(Of Integer)
        m_Materials = New List(Of Material)
        Dim vertices(mle.VertexCount - 1) As CustomVertex.PositionNormalTextured
        Dim verIdx As Integer
        For Each rtg As CModelLibraryEntry.RawTriangleGroup In mle.m_rawTriangleGroups
            m_offsets.Add(rtg.m_startIndex)


            ' BaseLoader MESHX should use the same materials..
            m_Materials.Add(New Material())
            ' Each triangle adds three consecutive vertices, and verIdx carries on across groups,
            ' so the groups are packed back to back in list order.
            For el As Integer = 0 To rtg.m_rawTriangles.Count - 1
                vertices(verIdx) = rtg.m_rawTriangles(el).vert0

                verIdx += 1
                vertices(verIdx) = rtg.m_rawTriangles(el).vert1
                verIdx += 1
                vertices(verIdx) = rtg.m_rawTriangles(el).vert2
                verIdx += 1
            Next
        Next

        m_vertexBuffer.SetData(vertices, 0, 0)
        m_numVerts = verIdx
      
    End Sub

    Public Sub CalculateBoundingSphere()
        Dim stream As GraphicsStream
        ' Lock(0, 0, 0) maps the whole buffer, and Unlock must follow before it is drawn; the
        ' sphere's center is written into m_center and its radius returned.
        stream = m_vertexBuffer.Lock(0, 0, 0)
        m_boundingRadius = Geometry.ComputeBoundingSphere(stream, m_numVerts, CustomVertex.PositionNormalTextured.Format, m_center)
        m_vertexBuffer.Unlock()
    End Sub

End Class
