''' <summary>
''' Shows one of ten 64-texel-wide frames from a 640-texel-wide strip on a single quad, with the
''' frame chosen by value.
''' </summary>
Friend Class CPictureBox
    Inherits CControl

    ''' <summary>
    ''' One quad showing picture 0 until the first value.
    ''' </summary>
    Public Sub New(ByVal rect As Rectangle, ByVal texFileName As String)
        MyBase.New(EControlClass.PictureBox, texFileName)
        Dim U(3) As Single
        Dim V(3) As Single
        Me.GetUV(0, U, V)
        Me.m_quads.Add(New CQuad(rect))
        Me.m_quads(0).SetUV(U, V)
    End Sub

    ''' <summary>
    ''' Value 3 maps U from 192/640=0.3 to 256/640=0.4 over the full height. Values outside 0..9
    ''' clamp.
    ''' </summary>
    Private Sub GetUV(ByVal value As Integer, ByRef U() As Single, ByRef V() As Single)
        If value < 0 Then value = 0
        If value > 9 Then value = 9

        Dim texelFactor As Single = 1.0F / 640.0F 'one texel = 1.0/(texture dimension)
        Dim texelLocStart As Integer
        Dim texelRowStart As Integer

        texelRowStart = 0
        texelLocStart = value * 64

        U(0) = texelLocStart * texelFactor
        U(1) = (texelLocStart + 64) * texelFactor
        U(2) = (texelLocStart + 64) * texelFactor
        U(3) = texelLocStart * texelFactor

        V(0) = 0
        V(1) = 0
        V(2) = 1.0F
        V(3) = 1.0F
    End Sub

    Public Overrides Property value() As Integer
        Get
            Return Me.m_value
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            If value > 10 Then value = 10

            Me.m_value = value

            Dim U(3) As Single
            Dim V(3) As Single

            Me.GetUV(value, U, V)
            Me.m_quads(0).SetUV(U, V)

            ' Raised on every assignment, even an unchanged value, so each write rebuilds the
            ' owner's buffer.
            RaiseEvent SetDirtyBuffer()
        End Set
    End Property

    Public Event SetDirtyBuffer()

End Class
