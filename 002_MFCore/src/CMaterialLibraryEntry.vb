''' <summary>
''' A material's record in CMediaLibrary: name, source archive index, size, pixel format.
''' </summary>
''' <remarks></remarks>
Public Class CMaterialLibraryEntry
    Public m_width As Integer
    Public m_height As Integer
    Public m_name As String
    Public m_sourceFileIndex As Integer
    Public m_firstDataBlockIndex As Integer
    ''' <summary>
    ''' Zero is Format.Unknown until a real pixel format is assigned.
    ''' </summary>
    Public m_imageFormat As Microsoft.DirectX.Direct3D.Format = 0
End Class
