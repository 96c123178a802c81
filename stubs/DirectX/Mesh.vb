' Stands in for Managed DirectX 1.1's Direct3D buffers, Mesh and the D3DX Geometry helpers. The
' buffers keep the bytes written into them, so that meshes can be picked and bounds computed; the
' geometry tests are real and follow D3DX.
Imports System.Runtime.InteropServices

Namespace Microsoft.DirectX.Direct3D

    Friend Module BufferData

        ''' <summary>
        ''' Size in bytes of one vertex of the given format (texture coordinates as two floats).
        ''' </summary>
        Friend Function GetFormatSize(ByVal format As VertexFormats) As Integer
            Dim size As Integer = 0
            If (format And VertexFormats.Transformed) <> 0 Then
                size += 16
            ElseIf (format And VertexFormats.Position) <> 0 Then
                size += 12
            End If
            If (format And VertexFormats.Normal) <> 0 Then size += 12
            If (format And VertexFormats.PointSize) <> 0 Then size += 4
            If (format And VertexFormats.Diffuse) <> 0 Then size += 4
            If (format And VertexFormats.Specular) <> 0 Then size += 4
            size += 8 * ((format >> 8) And &HF)
            Return size
        End Function

        ''' <summary>
        ''' Copies data (a structure or an array) in at offset; what does not fit is left out.
        ''' </summary>
        Friend Sub WriteData(ByVal target() As Byte, ByVal offset As Integer, ByVal data As Object)
            Dim bytes() As Byte = GraphicsStream.ToBytes(data)
            Array.Copy(bytes, 0, target, offset, Math.Min(bytes.Length, target.Length - offset))
        End Sub

        Friend Function LockData(ByVal target() As Byte, ByVal offsetToLock As Integer, ByVal sizeToLock As Integer) As GraphicsStream
            If sizeToLock = 0 Then sizeToLock = target.Length - offsetToLock
            Return New GraphicsStream(target, offsetToLock, sizeToLock)
        End Function

        Friend Function ReadPosition(ByVal data() As Byte, ByVal offset As Integer) As Vector3
            Return New Vector3(BitConverter.ToSingle(data, offset), BitConverter.ToSingle(data, offset + 4), BitConverter.ToSingle(data, offset + 8))
        End Function
    End Module

    ''' <summary>
    ''' Keeps its bytes. A buffer in the default pool raises Created again after each device
    ''' reset, as the real one does when it is recreated.
    ''' </summary>
    Public Class VertexBuffer
        Inherits Resource

        Private m_device As Device
        Private m_pool As Pool
        Private m_data() As Byte

        Public Event Created As EventHandler

        Public Sub New(ByVal typeVertexType As Type, ByVal numVerts As Integer, ByVal device As Device, ByVal usage As Usage, _
                       ByVal vertexFormat As VertexFormats, ByVal pool As Pool)
            Me.New(device, numVerts * Marshal.SizeOf(typeVertexType), usage, vertexFormat, pool)
        End Sub

        ''' <summary>
        ''' usage and vertexFormat are ignored here, and device serves only for its DeviceReset
        ''' event, whereas Direct3D creates the buffer on that device with that usage and vertex
        ''' format.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal sizeOfBufferInBytes As Integer, ByVal usage As Usage, _
                       ByVal vertexFormat As VertexFormats, ByVal pool As Pool)
            ReDim m_data(sizeOfBufferInBytes - 1)
            m_device = device
            m_pool = pool
            If m_pool = Pool.Default Then
                AddHandler m_device.DeviceReset, AddressOf OnDeviceReset
            End If
        End Sub

        Friend ReadOnly Property Data() As Byte()
            Get
                Return m_data
            End Get
        End Property

        ''' <summary>
        ''' flags is ignored and no lock is taken here, whereas Direct3D's SetData locks the buffer
        ''' with these flags, copies the data in and unlocks it.
        ''' </summary>
        Public Sub SetData(ByVal data As Object, ByVal lockAtOffset As Integer, ByVal flags As LockFlags)
            WriteData(m_data, lockAtOffset, data)
        End Sub

        ''' <summary>
        ''' A size of 0 locks from the offset to the end. Writes go straight into the buffer.
        ''' </summary>
        Public Function Lock(ByVal offsetToLock As Integer, ByVal sizeToLock As Integer, ByVal flags As LockFlags) As GraphicsStream
            Return LockData(m_data, offsetToLock, sizeToLock)
        End Function

        ''' <summary>
        ''' Empty in this stub; in Direct3D, Unlock ends the lock that Lock took on the buffer.
        ''' </summary>
        Public Sub Unlock()
        End Sub

        Private Sub OnDeviceReset(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent Created(Me, EventArgs.Empty)
        End Sub

        Public Overrides Sub Dispose()
            If m_pool = Pool.Default Then
                RemoveHandler m_device.DeviceReset, AddressOf OnDeviceReset
            End If
            MyBase.Dispose()
        End Sub
    End Class

    Public Class IndexBuffer
        Inherits Resource

        Private m_sixteenBit As Boolean
        Private m_data() As Byte

        ''' <summary>
        ''' device, usage and pool are ignored here, whereas Direct3D creates the index buffer on
        ''' that device with that usage in that pool.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal sizeOfBufferInBytes As Integer, ByVal usage As Usage, ByVal pool As Pool, ByVal sixteenBitIndices As Boolean)
            ReDim m_data(sizeOfBufferInBytes - 1)
            m_sixteenBit = sixteenBitIndices
        End Sub

        Friend Function GetIndex(ByVal i As Integer) As Integer
            If m_sixteenBit Then
                Return BitConverter.ToUInt16(m_data, i * 2)
            End If
            Return BitConverter.ToInt32(m_data, i * 4)
        End Function

        ''' <summary>
        ''' flags is ignored and no lock is taken, unlike Direct3D's SetData, which locks the buffer
        ''' with these flags around the copy.
        ''' </summary>
        Public Sub SetData(ByVal data As Object, ByVal lockAtOffset As Integer, ByVal flags As LockFlags)
            WriteData(m_data, lockAtOffset, data)
        End Sub
    End Class

    Public Structure AttributeRange
        Public AttributeId As Integer
        Public FaceStart As Integer
        Public FaceCount As Integer
        Public VertexStart As Integer
        Public VertexCount As Integer
    End Structure

    ''' <summary>
    ''' Only Dist is kept in this stub; Direct3D's IntersectInformation also carries FaceIndex, U
    ''' and V, which its intersection methods fill in.
    ''' </summary>
    Public Structure IntersectInformation
        Public Dist As Single
    End Structure

    ''' <summary>
    ''' A triangle mesh whose vertex buffer (position first in each vertex) and index buffer keep
    ''' their data; DrawSubset draws nothing, Intersect tests every face.
    ''' </summary>
    Public Class Mesh
        Implements IDisposable

        Private m_numFaces As Integer
        Private m_numVertices As Integer
        Private m_vertexFormat As VertexFormats
        Private m_vertexBuffer As VertexBuffer
        Private m_indexBuffer As IndexBuffer
        Private m_attributeTable() As AttributeRange = New AttributeRange() {}

        ''' <summary>
        ''' options are read only for Use32Bit, and both buffers always go in the managed pool,
        ''' whereas Direct3D takes the pool and usage of the mesh's buffers from the MeshFlags it is
        ''' given.
        ''' </summary>
        Public Sub New(ByVal numFaces As Integer, ByVal numVertices As Integer, ByVal options As MeshFlags, ByVal vertexFormat As VertexFormats, ByVal device As Device)
            m_numFaces = numFaces
            m_numVertices = numVertices
            m_vertexFormat = vertexFormat
            m_vertexBuffer = New VertexBuffer(device, numVertices * GetFormatSize(vertexFormat), Usage.None, vertexFormat, Pool.Managed)
            Dim sixteenBit As Boolean = (options And MeshFlags.Use32Bit) = 0
            m_indexBuffer = New IndexBuffer(device, numFaces * 3 * If(sixteenBit, 2, 4), Usage.None, Pool.Managed, sixteenBit)
        End Sub

        Public Sub SetVertexBufferData(ByVal data As Object, ByVal flags As LockFlags)
            m_vertexBuffer.SetData(data, 0, flags)
        End Sub

        Public Sub SetIndexBufferData(ByVal data As Object, ByVal flags As LockFlags)
            m_indexBuffer.SetData(data, 0, flags)
        End Sub

        Public Sub SetAttributeTable(ByVal table() As AttributeRange)
            m_attributeTable = CType(table.Clone(), AttributeRange())
        End Sub

        Public Sub DrawSubset(ByVal attributeID As Integer)
        End Sub

        ''' <summary>
        ''' The nearest face the ray crosses (either side); Dist is in units of rayDir's length.
        ''' </summary>
        Public Function Intersect(ByVal rayPos As Vector3, ByVal rayDir As Vector3, ByRef closestHit As IntersectInformation) As Boolean
            Dim stride As Integer = GetFormatSize(m_vertexFormat)
            Dim data() As Byte = m_vertexBuffer.Data
            Dim found As Boolean = False
            Dim hit As IntersectInformation
            closestHit = New IntersectInformation
            For face As Integer = 0 To m_numFaces - 1
                Dim p0 As Vector3 = ReadPosition(data, m_indexBuffer.GetIndex(face * 3) * stride)
                Dim p1 As Vector3 = ReadPosition(data, m_indexBuffer.GetIndex(face * 3 + 1) * stride)
                Dim p2 As Vector3 = ReadPosition(data, m_indexBuffer.GetIndex(face * 3 + 2) * stride)
                If Geometry.IntersectTri(p0, p1, p2, rayPos, rayDir, hit) Then
                    If Not found OrElse hit.Dist < closestHit.Dist Then
                        closestHit = hit
                        found = True
                    End If
                End If
            Next
            Return found
        End Function

        ''' <summary>
        ''' D3DXCreateSphere: centered on the origin, poles on the Z axis, position and normal.
        ''' </summary>
        Public Shared Function Sphere(ByVal device As Device, ByVal radius As Single, ByVal slices As Integer, ByVal stacks As Integer) As Mesh
            Dim numVertices As Integer = 2 + (stacks - 1) * slices
            Dim numFaces As Integer = 2 * slices * (stacks - 1)
            Dim sphereMesh As New Mesh(numFaces, numVertices, MeshFlags.Managed, VertexFormats.Position Or VertexFormats.Normal, device)

            Dim verts(numVertices * 6 - 1) As Single
            Dim normals As New List(Of Vector3)
            normals.Add(New Vector3(0, 0, 1))
            For stack As Integer = 1 To stacks - 1
                Dim phi As Double = Math.PI * stack / stacks
                For slice As Integer = 0 To slices - 1
                    Dim theta As Double = 2 * Math.PI * slice / slices
                    normals.Add(New Vector3(CSng(Math.Sin(phi) * Math.Cos(theta)), CSng(Math.Sin(phi) * Math.Sin(theta)), CSng(Math.Cos(phi))))
                Next
            Next
            normals.Add(New Vector3(0, 0, -1))
            For i As Integer = 0 To numVertices - 1
                verts(i * 6) = normals(i).X * radius
                verts(i * 6 + 1) = normals(i).Y * radius
                verts(i * 6 + 2) = normals(i).Z * radius
                verts(i * 6 + 3) = normals(i).X
                verts(i * 6 + 4) = normals(i).Y
                verts(i * 6 + 5) = normals(i).Z
            Next

            Dim indices As New List(Of Short)
            Dim last As Integer = numVertices - 1
            For slice As Integer = 0 To slices - 1
                Dim nextSlice As Integer = (slice + 1) Mod slices
                indices.AddRange(New Short() {0, CShort(1 + nextSlice), CShort(1 + slice)})
            Next
            For stack As Integer = 1 To stacks - 2
                Dim ring As Integer = 1 + (stack - 1) * slices
                For slice As Integer = 0 To slices - 1
                    Dim nextSlice As Integer = (slice + 1) Mod slices
                    Dim a As Integer = ring + slice, b As Integer = ring + nextSlice
                    Dim c As Integer = ring + slices + slice, d As Integer = ring + slices + nextSlice
                    indices.AddRange(New Short() {CShort(a), CShort(b), CShort(c), CShort(b), CShort(d), CShort(c)})
                Next
            Next
            Dim lastRing As Integer = 1 + (stacks - 2) * slices
            For slice As Integer = 0 To slices - 1
                Dim nextSlice As Integer = (slice + 1) Mod slices
                indices.AddRange(New Short() {CShort(last), CShort(lastRing + slice), CShort(lastRing + nextSlice)})
            Next

            sphereMesh.SetVertexBufferData(verts, LockFlags.None)
            sphereMesh.SetIndexBufferData(indices.ToArray(), LockFlags.None)
            Dim range As New AttributeRange
            range.FaceCount = numFaces
            range.VertexCount = numVertices
            sphereMesh.SetAttributeTable(New AttributeRange() {range})
            Return sphereMesh
        End Function

        ''' <summary>
        ''' D3DXCreateBox: centered on the origin, four vertices (position and normal) per side.
        ''' </summary>
        Public Shared Function Box(ByVal device As Device, ByVal width As Single, ByVal height As Single, ByVal depth As Single) As Mesh
            Dim boxMesh As New Mesh(12, 24, MeshFlags.Managed, VertexFormats.Position Or VertexFormats.Normal, device)
            Dim half As New Vector3(width / 2, height / 2, depth / 2)
            Dim normals() As Vector3 = {New Vector3(-1, 0, 0), New Vector3(0, 1, 0), New Vector3(1, 0, 0), _
                                        New Vector3(0, -1, 0), New Vector3(0, 0, 1), New Vector3(0, 0, -1)}
            Dim verts(24 * 6 - 1) As Single
            Dim indices(35) As Short
            For side As Integer = 0 To 5
                Dim n As Vector3 = normals(side)
                ' Two axes across the side, so that n + a*s + b*t walks its corners in order.
                Dim s As New Vector3(Math.Abs(n.Y), Math.Abs(n.Z), Math.Abs(n.X))
                Dim t As Vector3 = Vector3.Cross(n, s)
                Dim corners() As Vector3 = {n + s + t, n + s - t, n - s - t, n - s + t}
                For c As Integer = 0 To 3
                    Dim i As Integer = side * 4 + c
                    verts(i * 6) = corners(c).X * half.X
                    verts(i * 6 + 1) = corners(c).Y * half.Y
                    verts(i * 6 + 2) = corners(c).Z * half.Z
                    verts(i * 6 + 3) = n.X
                    verts(i * 6 + 4) = n.Y
                    verts(i * 6 + 5) = n.Z
                Next
                Dim first As Integer = side * 4
                Dim faceIndices() As Integer = {0, 1, 2, 2, 3, 0}
                For k As Integer = 0 To 5
                    indices(side * 6 + k) = CShort(first + faceIndices(k))
                Next
            Next
            boxMesh.SetVertexBufferData(verts, LockFlags.None)
            boxMesh.SetIndexBufferData(indices, LockFlags.None)
            Dim range As New AttributeRange
            range.FaceCount = 12
            range.VertexCount = 24
            boxMesh.SetAttributeTable(New AttributeRange() {range})
            Return boxMesh
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_vertexBuffer.Dispose()
            m_indexBuffer.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The D3DX geometry tests. Rays start at rayPosition and run along rayDirection (not
    ''' normalized); hits behind the start do not count.
    ''' </summary>
    Public NotInheritable Class Geometry

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Both sides of the triangle count. Dist is the ray parameter.
        ''' </summary>
        Public Shared Function IntersectTri(ByVal p0 As Vector3, ByVal p1 As Vector3, ByVal p2 As Vector3, ByVal rayPos As Vector3, ByVal rayDir As Vector3, _
                                            ByRef intersectInformation As IntersectInformation) As Boolean
            Dim edge1 As Vector3 = p1 - p0
            Dim edge2 As Vector3 = p2 - p0
            Dim pvec As Vector3 = Vector3.Cross(rayDir, edge2)
            Dim det As Single = Vector3.Dot(edge1, pvec)
            If det = 0 Then Return False
            Dim invDet As Single = 1.0F / det
            Dim tvec As Vector3 = rayPos - p0
            Dim u As Single = Vector3.Dot(tvec, pvec) * invDet
            If u < 0 OrElse u > 1 Then Return False
            Dim qvec As Vector3 = Vector3.Cross(tvec, edge1)
            Dim v As Single = Vector3.Dot(rayDir, qvec) * invDet
            If v < 0 OrElse u + v > 1 Then Return False
            Dim dist As Single = Vector3.Dot(edge2, qvec) * invDet
            If dist < 0 Then Return False
            intersectInformation.Dist = dist
            Return True
        End Function

        ''' <summary>
        ''' Whether the ray meets the axis-aligned box (a start inside counts).
        ''' </summary>
        Public Shared Function BoxBoundProbe(ByVal minVector As Vector3, ByVal maxVector As Vector3, ByVal rayPosition As Vector3, ByVal rayDirection As Vector3) As Boolean
            Dim tNear As Single = 0.0F
            Dim tFar As Single = Single.MaxValue
            Dim mins() As Single = {minVector.X, minVector.Y, minVector.Z}
            Dim maxs() As Single = {maxVector.X, maxVector.Y, maxVector.Z}
            Dim pos() As Single = {rayPosition.X, rayPosition.Y, rayPosition.Z}
            Dim dir() As Single = {rayDirection.X, rayDirection.Y, rayDirection.Z}
            For axis As Integer = 0 To 2
                If dir(axis) = 0 Then
                    If pos(axis) < mins(axis) OrElse pos(axis) > maxs(axis) Then Return False
                Else
                    Dim t1 As Single = (mins(axis) - pos(axis)) / dir(axis)
                    Dim t2 As Single = (maxs(axis) - pos(axis)) / dir(axis)
                    If t1 > t2 Then
                        Dim tmp As Single = t1 : t1 = t2 : t2 = tmp
                    End If
                    tNear = Math.Max(tNear, t1)
                    tFar = Math.Min(tFar, t2)
                    If tNear > tFar Then Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Whether the ray meets the sphere (a start inside counts).
        ''' </summary>
        Public Shared Function SphereBoundProbe(ByVal center As Vector3, ByVal radius As Single, ByVal rayPosition As Vector3, ByVal rayDirection As Vector3) As Boolean
            Dim difference As Vector3 = rayPosition - center
            Dim a As Single = rayDirection.LengthSq()
            Dim b As Single = Vector3.Dot(difference, rayDirection)
            Dim c As Single = difference.LengthSq() - radius * radius
            Dim d As Single = b * b - a * c
            If d <= 0 OrElse Math.Sqrt(d) <= b Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Center is the mean of the positions, the radius the largest distance from it. The
        ''' positions are read from the start of the locked stream, one per vertex of the format.
        ''' </summary>
        Public Shared Function ComputeBoundingSphere(ByVal pointsFvf As GraphicsStream, ByVal numVertices As Integer, ByVal vertexFormat As VertexFormats, _
                                                     ByRef center As Vector3) As Single
            Dim stride As Integer = GetFormatSize(vertexFormat)
            Dim data() As Byte = pointsFvf.Data
            Dim start As Integer = pointsFvf.DataOffset
            Dim sum As Vector3 = Vector3.Empty
            For i As Integer = 0 To numVertices - 1
                sum += ReadPosition(data, start + i * stride)
            Next
            center = Vector3.Empty
            If numVertices > 0 Then center = sum * (1.0F / numVertices)
            Dim radius As Single = 0
            For i As Integer = 0 To numVertices - 1
                radius = Math.Max(radius, (ReadPosition(data, start + i * stride) - center).Length())
            Next
            Return radius
        End Function
    End Class

End Namespace
