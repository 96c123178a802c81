''' <summary>
''' Draws a frame quad and a fill quad. The fill's width follows a 0..100 value and its color comes
''' from f_GradientColor. At 0 the fill quad is left out of Quads.
''' </summary>
Friend Class CProgressBar
    Inherits CControl

    Private m_barRect As Rectangle

    ''' <summary>
    ''' Quad 0 is the frame over rect and quad 1 the fill over barRect, both with the whole
    ''' texture.
    ''' </summary>
    Public Sub New(ByVal rect As Rectangle, ByVal barRect As Rectangle, ByVal texFileName As String)
        MyBase.New(EControlClass.ProgressBar, texFileName)
        Me.m_barRect = barRect
        Me.m_quads.Add(New CQuad(rect))
        Me.m_quads.Add(New CQuad(barRect))
    End Sub

    Public Overrides Property value() As Integer
        Get
            Return Me.m_value
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            If value > 100 Then value = 100
            If value <> Me.m_value Then
                Me.m_value = value

                If value <> 0 Then
                    ' Width 200 at 37 gives 74. Width 50 at 1 gives 0.5, which CInt rounds to 0
                    ' and which is then raised to 1 so that any non-zero value stays visible.
                    Dim fillWidth As Integer = CInt(Me.m_barRect.Width * Me.m_value * 0.01F)
                    If fillWidth <= 0 Then fillWidth = 1
                    Me.m_quads(1).Width = fillWidth
                End If

                Me.m_quads(1).Color = Me.f_GradientColor(value).ToArgb()
                RaiseEvent SetDirtyBuffer()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The count switches between 1 and 2 with the value. This is why the manager rebuilds its quad
    ''' list and start offsets whenever it is dirty.
    ''' </summary>
    Public Overrides ReadOnly Property Quads() As System.Collections.Generic.List(Of CQuad)
        Get
            If Me.m_value > 0 Then Return Me.m_quads.GetRange(0, 2)

            Return Me.m_quads.GetRange(0, 1)
        End Get
    End Property

    Public Event SetDirtyBuffer()

End Class
