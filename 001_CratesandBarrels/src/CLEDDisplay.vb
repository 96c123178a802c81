''' <summary>
''' Shows a non-negative integer as a fixed row of digit quads taken from a 512-texel-wide digit
''' sheet, in red or yellow. The constructor splits rect into one cell per digit. The value setter
''' clamps and zero-pads the value, updates each quad's texture coordinates, and raises
''' SetDirtyBuffer so the owner rebuilds its vertex buffer.
''' </summary>
Friend Class CLEDDisplay
    Inherits CControl

    Enum ELEDColor
        RED = 0
        YELLOW
    End Enum

    Private m_color As ELEDColor
    Private m_numDigits As Integer

    ''' <summary>
    ''' The digits split rect into equal cells, and all show 0 until the first value.
    ''' </summary>
    Public Sub New(ByVal rect As Rectangle, ByVal texFileName As String, ByVal ledColor As ELEDColor, ByVal numDigits As Integer)
        MyBase.New(EControlClass.LEDDisplay, texFileName)
        Me.m_color = ledColor
        Me.m_numDigits = numDigits

        ' Integer division: a 100-wide rect with 7 digits gives 14-wide cells and leaves 2 pixels
        ' unused on the right.
        Dim digitWidth As Integer = rect.Width \ numDigits
        Dim tU(3) As Single
        Dim tV(3) As Single
        Me.GetUV(0, tU, tV)
        For idx As Integer = 0 To numDigits - 1
            Dim q As New CQuad(New Rectangle(rect.X + idx * digitWidth, rect.Y, digitWidth, rect.Height))
            q.SetUV(tU, tV)
            Me.m_quads.Add(q)
        Next
    End Sub

    ''' <summary>
    ''' Cells are 72×96 texels. Digits 0-6 sit on the first row and 7-9 on a row starting at 96;
    ''' yellow sits 192 texels lower. Red 8: column 72, row 96, so U runs 0.140625-0.28125 and V
    ''' 0.1875-0.375. Out-of-range digits draw as 9.
    ''' </summary>
    Private Sub GetUV(ByVal digit As Integer, ByRef U() As Single, ByRef V() As Single)
        If digit < 0 Or digit > 9 Then digit = 9

        Dim texelFactor As Single = 1.0F / 512.0F 'one texel = 1.0/(texture dimension)
        Dim texelLocStart As Integer
        Dim texelRowStart As Integer

        texelRowStart = 0
        If digit > 6 Then
            texelRowStart = 96
            digit -= 7
        End If

        If Me.m_color = ELEDColor.YELLOW Then texelRowStart += 192
        texelLocStart = digit * 72

        U(0) = texelLocStart * texelFactor
        U(1) = (texelLocStart + 72) * texelFactor
        U(2) = (texelLocStart + 72) * texelFactor
        U(3) = texelLocStart * texelFactor

        V(0) = texelRowStart * texelFactor
        V(1) = texelRowStart * texelFactor
        V(2) = (texelRowStart + 96) * texelFactor
        V(3) = (texelRowStart + 96) * texelFactor
    End Sub

    Public Overrides Property value() As Integer
        Get
            Return Me.m_value
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            ' With 3 digits the ceiling is 999.
            If value > (10 ^ Me.m_numDigits) - 1 Then value = CInt((10 ^ Me.m_numDigits) - 1)
            If value <> Me.m_value Then
                Me.m_value = value

                Dim digits, digitFormat As String
                Dim idx As Integer
                Dim tU(3) As Single
                Dim tV(3) As Single

                digitFormat = ""
                For idx = 0 To Me.m_numDigits - 1
                    digitFormat = digitFormat & "0"
                Next
                ' A format of n zeros pads the number: 42 with 3 digits becomes "042", so the
                ' quads show 0, 4 and 2.
                digits = Me.m_value.ToString(digitFormat)

                For idx = 0 To Me.m_numDigits - 1
                    Me.GetUV(CInt(digits.Substring(idx, 1)), tU, tV)
                    Me.m_quads(idx).SetUV(tU, tV)
                Next
                RaiseEvent SetDirtyBuffer()
            End If
        End Set
    End Property

    Public Event SetDirtyBuffer()

End Class
