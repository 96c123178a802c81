''' <summary>
''' Plain data holders with public fields for choice options, flag options with a default setting,
''' and RGB colours.
''' </summary>
Public Class CFGDChoice
    Public m_optionValue As String
    Public m_optionText As String
End Class

Public Class CFGDFlags
    Public m_optionValue As Integer
    Public m_optionText As String
    Public m_defaultSetting As Boolean
End Class
Public Class CFGDColor
    Public R As Integer
    Public G As Integer
    Public B As Integer
End Class
