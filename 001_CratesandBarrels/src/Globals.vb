Namespace My

    ''' <summary>
    ''' The program's shared state and helpers. The project imports this module, so its members are
    ''' used unqualified; the geometry helpers are in GlobalsGeometry.vb.
    ''' </summary>
    Partial Module Globals

        Public g_BaseForm As MainForm
        Public g_Console As CConsole
        Public g_SoundManager As CSoundManager
        Public g_ObjectManager As CObjectManager
        Public g_Device As Microsoft.DirectX.Direct3D.Device
        Public g_config As CConfig
        Public g_player As CPlayer
        Public g_GUIManager As CGUIManager
        Public g_world As CWorld

        ''' <summary>
        ''' Game time in seconds since the last restart, without pauses, and the time the last frame
        ''' took. MainForm's frame update sets both.
        ''' </summary>
        Public g_elapsedTime As Single
        Public g_deltaTime As Single

        Public g_peanutGalleryEnabled As Boolean
        ''' <summary>
        ''' The g_elapsedTime after which the peanut gallery may say its next random line.
        ''' </summary>
        Public g_nextRandomDialogueTime As Single
        Public g_saidWelcome As Boolean
        ''' <summary>
        ''' Set by every menu click; the lobby breaks one of its props and clears it.
        ''' </summary>
        Public g_lobbyDestroySomething As Boolean
        Public g_debugAI As Boolean

        ''' <summary>
        ''' A whole number from min to max, both included: Random(1, 3) gives 1, 2 or 3. It draws on
        ''' Rnd, which MainForm seeds with Randomize.
        ''' </summary>
        Public Function Random(ByVal min As Integer, ByVal max As Integer) As Integer
            Return CInt(Int((max - min + 1) * Rnd())) + min
        End Function

        ''' <summary>
        ''' The value at x on the line through (x0, y0) and (x1, y1); outside x0..x1 it extrapolates.
        ''' Example: LinearInterpolate(0, 1, 2, 10, 20) = 15.
        ''' </summary>
        Public Function LinearInterpolate(ByVal x0 As Single, ByVal x As Single, ByVal x1 As Single, ByVal y0 As Single, ByVal y1 As Single) As Single
            Return y0 + (x - x0) * (y1 - y0) / (x1 - x0)
        End Function

    End Module

End Namespace

''' <summary>
''' The project imports both System and My.Globals, so an unqualified Random(min, max) would be
''' ambiguous with the System.Random type. A member of the program's own namespace is found before
''' any import, so this one binds those calls to My.Globals.Random.
''' </summary>
Module GlobalsRandom
    Public Function Random(ByVal min As Integer, ByVal max As Integer) As Integer
        Return My.Globals.Random(min, max)
    End Function
End Module
