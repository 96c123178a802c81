''' <summary>
''' Shows a seconds count as MM:SS on five quads from a 176-texel-wide strip of eleven 16-texel
''' cells. Cells 0-9 are digits and cell 10 is the separator.
''' </summary>
Friend Class CTimer
    Inherits CControl

    ''' <summary>
    ''' Five equal cells across rect, minutes, separator and seconds, showing 00:00 until the first
    ''' value.
    ''' </summary>
    Public Sub New(ByVal rect As Rectangle, ByVal texFileName As String)
        MyBase.New(EControlClass.Timer, texFileName)
        ' Integer division, so any remainder of rect.Width after five cells is left unused on the
        ' right.
        Dim cellWidth As Integer = rect.Width \ 5
        Dim tU(3) As Single
        Dim tV(3) As Single
        For idx As Integer = 0 To 4
            Dim q As New CQuad(New Rectangle(rect.X + idx * cellWidth, rect.Y, cellWidth, rect.Height))
            If idx = 2 Then
                Me.GetUV(10, tU, tV)
            Else
                Me.GetUV(0, tU, tV)
            End If
            q.SetUV(tU, tV)
            Me.m_quads.Add(q)
        Next
    End Sub

    ''' <summary>
    ''' Digit 4 maps U from 64/176 to 80/176. Anything outside 0..10 draws the separator.
    ''' </summary>
    Private Sub GetUV(ByVal digit As Integer, ByRef U() As Single, ByRef V() As Single)
        If digit < 0 Or digit > 10 Then digit = 10

        Dim texelFactor As Single = 1.0F / 176.0F 'one texel = 1.0/(texture dimension)
        Dim texelLocStart As Integer

        texelLocStart = digit * 16

        U(0) = texelLocStart * texelFactor
        U(1) = (texelLocStart + 16) * texelFactor
        U(2) = (texelLocStart + 16) * texelFactor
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
            ' 3599 seconds is 59:59. That is the most two minute digits can show, since
            ' TimeSpan.Minutes never exceeds 59.
            If value > 3599 Then value = 3599
            If value <> Me.m_value Then
                Me.m_value = value

                Dim t As TimeSpan
                Dim digits, digitFormat As String
                Dim idx As Integer
                Dim tU(3) As Single
                Dim tV(3) As Single

                digitFormat = "00"
                ' 754 seconds is 12 minutes 34 seconds, so the quads show 1, 2, separator, 3, 4.
                t = TimeSpan.FromSeconds(value)
                digits = t.Minutes.ToString(digitFormat)

                For idx = 0 To 1
                    Me.GetUV(CInt(digits.Substring(idx, 1)), tU, tV)
                    Me.m_quads(idx).SetUV(tU, tV)
                Next

                ' The separator cell is reset on every change even though it never changes.
                Me.GetUV(10, tU, tV)
                Me.m_quads(2).SetUV(tU, tV)

                digits = t.Seconds.ToString(digitFormat)

                For idx = 3 To 4
                    Me.GetUV(CInt(digits.Substring(idx - 3, 1)), tU, tV)
                    Me.m_quads(idx).SetUV(tU, tV)
                Next
                RaiseEvent SetDirtyBuffer()
            End If
        End Set
    End Property

    Public Event SetDirtyBuffer()

End Class
