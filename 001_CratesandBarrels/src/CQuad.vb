''' <summary>
''' One screen rectangle drawn as two triangles of six pre-transformed vertices, in pixels. The four
''' corners that SetUV takes are top-left, top-right, bottom-right and bottom-left.
''' </summary>
Friend Class CQuad
    Private m_vertices(5) As CustomVertex.TransformedColoredTextured
    Private m_rect As Rectangle
    Private m_color As Integer = System.Drawing.Color.White.ToArgb()
    Private m_U() As Single = {0, 1, 1, 0}
    Private m_V() As Single = {0, 0, 1, 1}

    ''' <summary>
    ''' The whole texture is mapped until SetUV picks a part of it.
    ''' </summary>
    Public Sub New(ByVal rect As Rectangle)
        m_rect = rect
        Me.BuildVertices()
    End Sub

    Public ReadOnly Property Vertices() As CustomVertex.TransformedColoredTextured()
        Get
            Return m_vertices
        End Get
    End Property

    ''' <summary>
    ''' In pixels. The left edge stays where it is, and the texture coordinates are kept.
    ''' </summary>
    Public Property Width() As Integer
        Get
            Return m_rect.Width
        End Get
        Set(ByVal value As Integer)
            m_rect.Width = value
            Me.BuildVertices()
        End Set
    End Property

    ''' <summary>
    ''' ARGB colour of all six vertices, which tints the texture.
    ''' </summary>
    Public Property Color() As Integer
        Get
            Return m_color
        End Get
        Set(ByVal value As Integer)
            m_color = value
            Me.BuildVertices()
        End Set
    End Property

    ''' <summary>
    ''' The values are copied, so the caller may reuse its arrays.
    ''' </summary>
    Public Sub SetUV(ByVal U() As Single, ByVal V() As Single)
        Array.Copy(U, m_U, 4)
        Array.Copy(V, m_V, 4)
        Me.BuildVertices()
    End Sub

    ''' <summary>
    ''' Triangles top-left, top-right, bottom-right and top-left, bottom-right, bottom-left.
    ''' </summary>
    Private Sub BuildVertices()
        Dim x() As Single = {m_rect.Left, m_rect.Right, m_rect.Right, m_rect.Left}
        Dim y() As Single = {m_rect.Top, m_rect.Top, m_rect.Bottom, m_rect.Bottom}
        Dim corners() As Integer = {0, 1, 2, 0, 2, 3}

        For idx As Integer = 0 To 5
            Dim c As Integer = corners(idx)
            m_vertices(idx) = New CustomVertex.TransformedColoredTextured(x(c), y(c), 0.0F, 1.0F, m_color, m_U(c), m_V(c))
        Next
    End Sub
End Class
