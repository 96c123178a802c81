' Base for every object drawn through Direct3D. Subclasses must supply the four device lifecycle
' hooks and Render. Each object holds a scaling matrix and a model rotation matrix, which the
' Render overrides shown here combine, in that order, with the heading quaternion and the position
' to form the world matrix. Both matrices start as identity, so an object that never sets them
' draws unscaled and unrotated. Spawn and PrecacheAssets do nothing by default.
Imports MFCore
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectSound
Imports System.Drawing

Public MustInherit Class CRenderObject
    Inherits CBaseObject
    Public m_culled As Boolean
    Protected m_Mesh As Mesh
    Protected m_Textures() As Direct3D.Texture
    Protected m_Transforms() As Matrix
    Protected m_Rectangles() As Rectangle

    Private m_matrixScaling As Matrix = Matrix.Identity
    Private m_modelRotationMatrix As Matrix = Matrix.Identity
    ''' <summary>
    ''' Bounding radius of the object; CPropStatic copies it from its model's m_boundingRadius.
    ''' </summary>
    Friend m_radius As Single
    Public m_modelName As String
    Friend m_HeadingQuaternion As Quaternion
    Public m_Forward As Vector3
    Public m_Right As Vector3
    Public m_Up As Vector3
    Public m_angles As Vector3

    Public MustOverride Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    Public MustOverride Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    Public MustOverride Sub OnLostDevice()
    Public MustOverride Sub OnDestroyDevice()
    Public MustOverride Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)

    Public ReadOnly Property ScalingMatrix() As Matrix
        Get
            Return m_matrixScaling
        End Get
    End Property
    Public ReadOnly Property ModelRotationMatrix() As Matrix
        Get
            Return m_modelRotationMatrix
        End Get
    End Property
    Public Sub SetScalingMatrix(ByVal mat As Matrix)
        m_matrixScaling = mat
    End Sub
    Public Sub SetModelRotationMatrix(ByVal mat As Matrix)
        m_modelRotationMatrix = mat
    End Sub
    Public Overridable ReadOnly Property HeadingQuaternion() As Quaternion 'get
        Get
            Return m_HeadingQuaternion
        End Get
    End Property
    Public Overridable ReadOnly Property Mesh() As Mesh 'get
        Get
            Return Me.m_Mesh
        End Get
    End Property
    ''' <summary>
    ''' Any load exception is swallowed and Nothing is returned, so callers must check the result
    ''' before using the texture.
    ''' </summary>
    Protected Function LoadSpriteTexture(ByRef device As Microsoft.DirectX.Direct3D.Device, ByVal fileName As String) As Texture
        Try
            LoadSpriteTexture = TextureLoader.FromFile(device, fileName)
        Catch ex As Exception
            LoadSpriteTexture = Nothing
        End Try
        Exit Function
    End Function
    Public Overridable Function PrecacheAssets() As Boolean
        ' By default it reports that nothing was precached.
        Return False
    End Function
    Friend Overridable Sub Spawn()

    End Sub
End Class
