' Drives the crowd's voice lines. Think reschedules itself every 0.25 time units. During play it
' nags a player who stands still, escalating from polite to urgent to angry clips the longer they
' stay idle. In the lobby it starts random dialogues. In any state it consumes the player's
' m_recentAction flag and queues one CScriptedDialog reaction clip for each flagged action. Each
' clip family remembers its two most recent picks so that lines do not repeat back to back.
Imports Microsoft.DirectX

Public Class CPeanutGallery
    Inherits CBaseObject

    Public Overrides Sub Think()
        ' Rescheduled before the enabled check, so a disabled gallery keeps being polled and
        ' resumes as soon as g_peanutGalleryEnabled becomes true again.
        m_nextThinkTime = g_elapsedTime + 0.25F

        If g_peanutGalleryEnabled = False Then Exit Sub

        Select Case g_BaseForm.GameState
            Case EGameState.InPlay
                'nag player to get going
                If Not m_lastPlayerPos = g_player.m_Position Then
                    'player moved
                    m_lastPlayerPos = g_player.m_Position
                    m_nextNagTime = g_elapsedTime  'allow him to nag immediately after...
                    m_lastPlayerMoveTime = g_elapsedTime
                    m_nagStage = 1
                    m_lastNagSentence1 = 0
                    m_lastNagSentence2 = 0
                Else
                    ' Nags only when the pause after the last nag has passed, user input is
                    ' allowed and nagging was enabled in the constructor; each tier sets its own
                    ' pause through m_nextNagTime.
                    If g_elapsedTime > m_nextNagTime AndAlso CBaseGame.UserInputAllowed _
                    AndAlso m_shouldNagToGetGoing Then
                        Dim timeSinceLastMove As Single
                        timeSinceLastMove = g_elapsedTime - m_lastPlayerMoveTime
                        Dim nextLine As Integer
                        ' Tiers are tested from the longest idle time down. For example, a player
                        ' who stops at 50 hears a polite line at 61 (next due at 66), an urgent
                        ' line at 71 (next due at 74.5), and angry lines from 81 every 2.
                        If timeSinceLastMove > 30 Then
                            ' Entering a new tier clears the history so picks from the previous
                            ' clip family cannot block picks in this one; the polite tier relies
                            ' on the reset made when the player moves.
                            If m_nagStage <> 3 Then
                                m_nagStage = 3
                                m_lastNagSentence1 = 0
                                m_lastNagSentence2 = 0
                            End If
                            ' Redraws until the number differs from both of the last two picks, so
                            ' no clip repeats within three nags.
                            Do
                                nextLine = Random(1, 9)
                            Loop Until nextLine <> m_lastNagSentence1 And nextLine <> m_lastNagSentence2
                            ' Shift the history: the previous last pick becomes the second-last.
                            m_lastNagSentence2 = m_lastNagSentence1
                            m_lastNagSentence1 = nextLine


                            ' The pick is appended to the clip-family name to form the sound key.
                            g_SoundManager.PlayStaticSound("snd_go_angry" & nextLine, 10, False, 0)
                            m_nextNagTime = g_elapsedTime + 2
                        ElseIf timeSinceLastMove > 20 Then
                            If m_nagStage <> 2 Then
                                m_nagStage = 2
                                m_lastNagSentence1 = 0
                                m_lastNagSentence2 = 0
                            End If
                            Do
                                nextLine = Random(1, 11)
                            Loop Until nextLine <> m_lastNagSentence1 And nextLine <> m_lastNagSentence2
                            m_lastNagSentence2 = m_lastNagSentence1
                            m_lastNagSentence1 = nextLine

                            g_SoundManager.PlayStaticSound("snd_go_urgent" & nextLine, 10, False, 0)
                            m_nextNagTime = g_elapsedTime + 3.5F
                        ElseIf timeSinceLastMove > 10 Then
                            Do
                                nextLine = Random(1, 11)
                            Loop Until nextLine <> m_lastNagSentence1 And nextLine <> m_lastNagSentence2
                            m_lastNagSentence2 = m_lastNagSentence1
                            m_lastNagSentence1 = nextLine

                            g_SoundManager.PlayStaticSound("snd_go_polite" & nextLine, 10, False, 0)
                            m_nextNagTime = g_elapsedTime + 5
                        End If
                    End If
                End If
            Case EGameState.InLobby
                TryRandomDialogue()
        End Select

        'check the action and react
        Dim reactionSound As String
        Dim nextLineForAction As Integer
        ' Stays empty for Neutral, and the empty test below is what decides whether a reaction is
        ' queued.
        reactionSound = ""
        Select Case g_player.m_recentAction
            Case EPlayerRecentAction.Neutral
                reactionSound = ""
            Case EPlayerRecentAction.Bad
                ' The flag is reset before anything else so this action is answered only once; the
                ' next Think sees Neutral unless the player acts again.
                g_player.m_recentAction = EPlayerRecentAction.Neutral
                ' Same no-repeat draw as the nags, with a separate two-pick history for each
                ' action kind.
                Do
                    nextLineForAction = Random(1, 18)
                Loop Until nextLineForAction <> m_lastBadSentence1 And nextLineForAction <> m_lastBadSentence2
                m_lastBadSentence2 = m_lastBadSentence1
                m_lastBadSentence1 = nextLineForAction
                reactionSound = "snd_action_bad" & nextLineForAction
            Case EPlayerRecentAction.VeryBad
                g_player.m_recentAction = EPlayerRecentAction.Neutral
                Do
                    nextLineForAction = Random(1, 11)
                Loop Until nextLineForAction <> m_lastVeryBadSentence1 And nextLineForAction <> m_lastVeryBadSentence2
                m_lastVeryBadSentence2 = m_lastVeryBadSentence1
                m_lastVeryBadSentence1 = nextLineForAction
                reactionSound = "snd_action_verybad" & nextLineForAction
            Case EPlayerRecentAction.Good
                g_player.m_recentAction = EPlayerRecentAction.Neutral
                Do
                    nextLineForAction = Random(1, 11)
                Loop Until nextLineForAction <> m_lastGoodSentence1 And nextLineForAction <> m_lastGoodSentence2
                m_lastGoodSentence2 = m_lastGoodSentence1
                m_lastGoodSentence1 = nextLineForAction
                reactionSound = "snd_action_good" & nextLineForAction
            Case EPlayerRecentAction.VeryGood
                g_player.m_recentAction = EPlayerRecentAction.Neutral
                Do
                    nextLineForAction = Random(1, 10)
                Loop Until nextLineForAction <> m_lastVeryGoodSentence1 And nextLineForAction <> m_lastVeryGoodSentence2
                m_lastVeryGoodSentence2 = m_lastVeryGoodSentence1
                m_lastVeryGoodSentence1 = nextLineForAction
                reactionSound = "snd_action_verygood" & nextLineForAction
        End Select

        ' The dialog gets g_elapsedTime plus 0.75 rather than playing at once, and from here it
        ' belongs to the object manager.
        If reactionSound <> "" Then
            'they just did something!
            'say a line based on their last event
            g_ObjectManager.AddObject(New CScriptedDialog(reactionSound, g_elapsedTime + 0.75F))
        End If
    End Sub
    ''' <summary>
    ''' Starts a random CScriptedDialog once the global g_nextRandomDialogueTime has passed, then
    ''' moves that time 12 plus Random(0, 5) ahead. For example, at 100 with a draw of 3, the next
    ''' dialogue is due at 115.
    ''' </summary>
    Friend Sub TryRandomDialogue()
        If g_elapsedTime > g_nextRandomDialogueTime Then
            ' enough time has passed:
            ' start a random dialogue
            g_nextRandomDialogueTime = g_elapsedTime + 12.0F + Random(0, 5)
            g_ObjectManager.AddObject(New CScriptedDialog(EScriptedDialogType.RandomDialogue))
        End If
    End Sub


    ''' <summary>
    ''' Position seen on the previous tick; the comparison is exact equality, so any movement at all
    ''' counts.
    ''' </summary>
    Private m_lastPlayerPos As Vector3
    Private m_lastPlayerMoveTime As Single

    Private m_nextNagTime As Single
    Private m_lastNagSentence1 As Integer
    Private m_lastNagSentence2 As Integer
    ''' <summary>
    ''' 1 polite, 2 urgent, 3 angry; only the urgent and angry tiers compare against it to decide
    ''' whether to clear the history.
    ''' </summary>
    Private m_nagStage As Integer = 1
    Private m_shouldNagToGetGoing As Boolean

    ''' <summary>
    ''' Two most recent picks for each reaction family; zero means nothing picked yet.
    ''' </summary>
    Private m_lastBadSentence1 As Integer
    Private m_lastBadSentence2 As Integer
    Private m_lastVeryBadSentence1 As Integer
    Private m_lastVeryBadSentence2 As Integer

    Private m_lastGoodSentence1 As Integer
    Private m_lastGoodSentence2 As Integer
    Private m_lastVeryGoodSentence1 As Integer
    Private m_lastVeryGoodSentence2 As Integer

    ''' <summary>
    ''' shouldNag only controls idle nagging; lobby dialogue and action reactions run regardless.
    ''' The gallery is removed on restart.
    ''' </summary>
    Public Sub New(ByVal shouldNag As Boolean)
        m_shouldNagToGetGoing = shouldNag
        m_removeOnRestart = True
    End Sub
End Class
