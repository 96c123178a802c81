''' <summary>
''' Base of the on-screen display's controls. A control is a list of quads that share one texture
''' from media\gui, and an integer value that the derived classes show.
''' </summary>
Friend MustInherit Class CControl

    Friend Enum EControlClass
        Panel
        ProgressBar
        LEDDisplay
        PictureBox
        Timer
    End Enum

    Public name As EControlName
    ''' <summary>
    ''' The panel this control sits on, or None for a panel.
    ''' </summary>
    Public Parent As EControlName
    Public zdepth As Integer
    ''' <summary>
    ''' First vertex of this control's quads in CGUIManager's vertex buffer.
    ''' </summary>
    Public StartVertex As Integer
    ''' <summary>
    ''' Image name without folder or extension.
    ''' </summary>
    Public m_textureName As String
    Public m_controlClass As EControlClass

    Protected m_value As Integer
    Protected m_quads As New List(Of CQuad)

    Protected Sub New(ByVal controlClass As EControlClass, ByVal texFileName As String)
        m_controlClass = controlClass
        m_textureName = texFileName
    End Sub

    Public Overridable Property value() As Integer
        Get
            Return Me.m_value
        End Get
        Set(ByVal value As Integer)
            Me.m_value = value
        End Set
    End Property

    ''' <summary>
    ''' The quads to draw, in order.
    ''' </summary>
    Public Overridable ReadOnly Property Quads() As List(Of CQuad)
        Get
            Return Me.m_quads
        End Get
    End Property

    ''' <summary>
    ''' Red at 0, yellow at 50 and green at 100, for a percentage.
    ''' </summary>
    Protected Function f_GradientColor(ByVal value As Integer) As Color
        If value < 50 Then
            Return Color.FromArgb(255, 255, CInt(255 * value / 50), 0)
        End If
        Return Color.FromArgb(255, CInt(255 * (100 - value) / 50), 255, 0)
    End Function
End Class
