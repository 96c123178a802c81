''' <summary>
''' Holds one opened file's name, file info, loaded map, error text and success flag.
''' </summary>
Public Class COpenFile
    Public m_filename As String
    Public m_FI As IO.FileInfo
    Public m_map As CMap
    Public sError As String
    Public success As Boolean
End Class
