''' <summary>
''' Shared program-wide state: a debug switch, the install directory used for cache paths, the
''' current texture, the selection colours and the entity library.
''' </summary>
Public Class Globals
    Public Shared g_DEBUG As Boolean = False
    Public Shared g_InstallDirectory As String
    Public Shared g_CurrentTexture As New CMaterialLibraryEntry

    Public Shared g_ObjectSelectColor As Color
    Public Shared g_ObjectHoverColor As Color

    Public Shared g_FGDLibrary As CFGDEntityLibrary_HalfLife
End Class
