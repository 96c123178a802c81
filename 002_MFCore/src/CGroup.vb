''' <summary>
''' Plain record of a group's name, ID, colour, parent ID and visibility.
''' </summary>
Public Class CGroup
  Public m_name As String
  Public m_ID As Integer
  Public m_color As System.Drawing.Color
  Public m_parent As Integer
  Public m_visible As Boolean
End Class
