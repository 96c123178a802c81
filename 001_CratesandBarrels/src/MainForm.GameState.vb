Partial Class MainForm

    ''' <summary>
    ''' The only writer of m_gameState: moves it to m_idealGameState when the two differ. Called at
    ''' the end of Initialize and on every unpaused frame.
    ''' To InLobby: everything is purged and the lobby started. To InLevelLoad (a launch from the
    ''' menu, or a restart): the game picked in the menu is made from m_chosenGameDetails with its
    ''' display and started, and InPlay is asked for next frame; a game that fails to start is
    ''' reported in the console and the lobby comes back. To InPlay: the menu is hidden.
    ''' </summary>
    Private Sub ManageGameState()
        If m_gameState = m_idealGameState Then Return

        Dim sError As String = ""
        Select Case m_idealGameState
            Case EGameState.InLobby
                PurgeAndRestart()
                m_gameState = EGameState.InLobby
                If m_lobby.Startup(sError) = False Then
                    g_Console.AddMessage("Unable to start the lobby: " & sError, EConsoleMessageType.Error)
                End If
                SetControlGroupVisibility(EActiveControlGroup.NewGame)

            Case EGameState.InLevelLoad
                m_gameState = EGameState.InLevelLoad
                SetControlGroupVisibility(EActiveControlGroup.Loading)
                PurgeAndRestart()

                Dim started As Boolean
                Dim guiFile As String = ""
                Try
                    ' The same order as CBaseGame.FillGameNames; each game's display layout is in
                    ' media\gui.
                    Select Case CBaseGame.m_currentGameNameIndex
                        Case 0
                            m_activeGame = New CMemory(m_chosenGameDetails)
                            guiFile = "memory.xml"
                        Case 1
                            m_activeGame = New CSnake(m_chosenGameDetails)
                            guiFile = "snake.xml"
                        Case 2
                            m_activeGame = New CSpaceInvaders(m_chosenGameDetails)
                            guiFile = "invaders.xml"
                        Case 3
                            m_activeGame = New CWhackAMole(m_chosenGameDetails)
                            guiFile = "whack.xml"
                        Case 4
                            m_activeGame = New CCratetris(m_chosenGameDetails)
                            guiFile = "cratetris.xml"
                        Case 5
                            m_activeGame = New CBreakout(m_chosenGameDetails)
                            guiFile = "breakout.xml"
                    End Select

                    g_GUIManager.Initialize(guiFile, False)
                    ' IncrementScore multiplies every award by this; nothing else sets it.
                    m_activeGame.m_scoreMultiplier = 1
                    started = m_activeGame.Startup(sError)
                Catch ex As Exception
                    sError = ex.Message
                End Try

                If started Then
                    ' Every game leaves LevelDone only on this interrupt.
                    CBaseGame.SetInterrupt(ELevelInterrupt.StartGame)
                    m_idealGameState = EGameState.InPlay
                Else
                    g_Console.AddMessage("Unable to start " & CBaseGame.m_games(CBaseGame.m_currentGameNameIndex).m_title & ": " & sError, EConsoleMessageType.Error)
                    m_idealGameState = EGameState.InLobby
                End If

            Case EGameState.InPlay
                m_gameState = EGameState.InPlay
                SetControlGroupVisibility(EActiveControlGroup.None)
                Me.Focus()
        End Select
    End Sub

End Class
