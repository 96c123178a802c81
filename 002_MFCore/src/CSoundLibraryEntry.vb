''' <summary>
''' Records a sound's name and the index of its source file.
''' </summary>
Public Class CSoundLibraryEntry
    Public m_name As String
    Public m_sourceFileIndex As Integer
   
End Class
