''' <summary>
''' Holds a named camera's position, look-at target and render mode, which defaults to flat-shaded.
''' </summary>
Public Class CCamera
  Public m_name As String
  Public m_position As Vector
  Public m_lookAt As Vector
  Public m_renderMode As ERenderMode = ERenderMode.FlatShaded
End Class
