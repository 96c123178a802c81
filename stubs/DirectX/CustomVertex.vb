' Stands in for Managed DirectX 1.1's Direct3D.CustomVertex: the fixed vertex layouts the program
' names, with their vertex format and size in bytes.
Imports System.Runtime.InteropServices

Namespace Microsoft.DirectX.Direct3D

    Public NotInheritable Class CustomVertex

        Private Sub New()
        End Sub

        <StructLayout(LayoutKind.Sequential)>
        Public Structure PositionColored
            Public X As Single
            Public Y As Single
            Public Z As Single
            Public Color As Integer

            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Diffuse
            Public Const StrideSize As Integer = 16

            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal c As Integer)
                X = xvalue
                Y = yvalue
                Z = zvalue
                Color = c
            End Sub

            Public Sub New(ByVal value As Vector3, ByVal c As Integer)
                X = value.X
                Y = value.Y
                Z = value.Z
                Color = c
            End Sub

            Public Property Position() As Vector3
                Get
                    Return New Vector3(X, Y, Z)
                End Get
                Set(ByVal value As Vector3)
                    X = value.X
                    Y = value.Y
                    Z = value.Z
                End Set
            End Property
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure PositionTextured
            Public X As Single
            Public Y As Single
            Public Z As Single
            Public Tu As Single
            Public Tv As Single

            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Texture1
            Public Const StrideSize As Integer = 20

            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal u As Single, ByVal v As Single)
                X = xvalue
                Y = yvalue
                Z = zvalue
                Tu = u
                Tv = v
            End Sub

            Public Sub New(ByVal value As Vector3, ByVal u As Single, ByVal v As Single)
                X = value.X
                Y = value.Y
                Z = value.Z
                Tu = u
                Tv = v
            End Sub

            Public Property Position() As Vector3
                Get
                    Return New Vector3(X, Y, Z)
                End Get
                Set(ByVal value As Vector3)
                    X = value.X
                    Y = value.Y
                    Z = value.Z
                End Set
            End Property
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure PositionNormalTextured
            Public X As Single
            Public Y As Single
            Public Z As Single
            Public Nx As Single
            Public Ny As Single
            Public Nz As Single
            Public Tu As Single
            Public Tv As Single

            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Texture1
            Public Const StrideSize As Integer = 32

            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal nxvalue As Single, ByVal nyvalue As Single, ByVal nzvalue As Single, ByVal u As Single, ByVal v As Single)
                X = xvalue
                Y = yvalue
                Z = zvalue
                Nx = nxvalue
                Ny = nyvalue
                Nz = nzvalue
                Tu = u
                Tv = v
            End Sub

            Public Sub New(ByVal pos As Vector3, ByVal nor As Vector3, ByVal u As Single, ByVal v As Single)
                X = pos.X
                Y = pos.Y
                Z = pos.Z
                Nx = nor.X
                Ny = nor.Y
                Nz = nor.Z
                Tu = u
                Tv = v
            End Sub

            Public Property Position() As Vector3
                Get
                    Return New Vector3(X, Y, Z)
                End Get
                Set(ByVal value As Vector3)
                    X = value.X
                    Y = value.Y
                    Z = value.Z
                End Set
            End Property

            Public Property Normal() As Vector3
                Get
                    Return New Vector3(Nx, Ny, Nz)
                End Get
                Set(ByVal value As Vector3)
                    Nx = value.X
                    Ny = value.Y
                    Nz = value.Z
                End Set
            End Property
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure PositionNormalColored
            Public X As Single
            Public Y As Single
            Public Z As Single
            Public Nx As Single
            Public Ny As Single
            Public Nz As Single
            Public Color As Integer

            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Diffuse
            Public Const StrideSize As Integer = 28

            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal nxvalue As Single, ByVal nyvalue As Single, ByVal nzvalue As Single, ByVal c As Integer)
                X = xvalue
                Y = yvalue
                Z = zvalue
                Nx = nxvalue
                Ny = nyvalue
                Nz = nzvalue
                Color = c
            End Sub

            Public Sub New(ByVal pos As Vector3, ByVal nor As Vector3, ByVal c As Integer)
                X = pos.X
                Y = pos.Y
                Z = pos.Z
                Nx = nor.X
                Ny = nor.Y
                Nz = nor.Z
                Color = c
            End Sub

            Public Property Position() As Vector3
                Get
                    Return New Vector3(X, Y, Z)
                End Get
                Set(ByVal value As Vector3)
                    X = value.X
                    Y = value.Y
                    Z = value.Z
                End Set
            End Property

            Public Property Normal() As Vector3
                Get
                    Return New Vector3(Nx, Ny, Nz)
                End Get
                Set(ByVal value As Vector3)
                    Nx = value.X
                    Ny = value.Y
                    Nz = value.Z
                End Set
            End Property
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure PositionColoredTextured
            Public X As Single
            Public Y As Single
            Public Z As Single
            Public Color As Integer
            Public Tu As Single
            Public Tv As Single

            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Diffuse Or VertexFormats.Texture1
            Public Const StrideSize As Integer = 24

            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal c As Integer, ByVal u As Single, ByVal v As Single)
                X = xvalue
                Y = yvalue
                Z = zvalue
                Color = c
                Tu = u
                Tv = v
            End Sub

            Public Sub New(ByVal value As Vector3, ByVal c As Integer, ByVal u As Single, ByVal v As Single)
                X = value.X
                Y = value.Y
                Z = value.Z
                Color = c
                Tu = u
                Tv = v
            End Sub

            Public Property Position() As Vector3
                Get
                    Return New Vector3(X, Y, Z)
                End Get
                Set(ByVal value As Vector3)
                    X = value.X
                    Y = value.Y
                    Z = value.Z
                End Set
            End Property
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure TransformedColoredTextured
            Public X As Single
            Public Y As Single
            Public Z As Single
            Public Rhw As Single
            Public Color As Integer
            Public Tu As Single
            Public Tv As Single

            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Diffuse Or VertexFormats.Texture1
            Public Const StrideSize As Integer = 28

            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal rhwvalue As Single, ByVal c As Integer, ByVal u As Single, ByVal v As Single)
                X = xvalue
                Y = yvalue
                Z = zvalue
                Rhw = rhwvalue
                Color = c
                Tu = u
                Tv = v
            End Sub

        End Structure

    End Class

End Namespace
