''' <summary>
''' A plain textured rectangle that other controls sit on.
''' </summary>
Friend Class CPanel
    Inherits CControl

    ''' <summary>
    ''' How many controls name this panel as their parent.
    ''' </summary>
    Public NumControls As Integer

    Public Sub New(ByVal rect As Rectangle, ByVal texFileName As String)
        MyBase.New(EControlClass.Panel, texFileName)
        Me.m_quads.Add(New CQuad(rect))
    End Sub
End Class
