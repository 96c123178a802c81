' Plays timed voice lines. A constructor fills m_scripts with Script entries whose m_time is an
' absolute g_elapsedTime value, and Think polls every 0.1 seconds, playing each entry once after
' its time has passed. The type-based constructor builds sequences for a player death, a failure,
' mission completion, a level start, or a random configured dialogue. Within those sequences, the
' random reaction lines are spaced by Random(8, 15) tenths of a second. Once every entry has
' played, the object flags itself for removal.
Imports MFCore

Friend Class CScriptedDialog
    Inherits CBaseObject
    Friend m_scripts As New List(Of Script)
    Friend Sub New()
    End Sub
    ''' <summary>
    ''' Adds a single line from a sound name. Think compares time with g_elapsedTime, so time must
    ''' be an absolute time, not a delay.
    ''' </summary>
    Friend Sub New(ByVal configName As String, ByVal time As Single)
        m_scripts.Add(New Script(time, configName))
        Me.SetNextThink(0.1F)
    End Sub
    Friend Sub New(ByVal type As EScriptedDialogType)

        Dim startTime As Single = g_elapsedTime

        Select Case type
            Case EScriptedDialogType.PlayerKilled
                    ' Time 0 is always in the past, so the game-over sound plays on the first
                    ' Think. Its volume is 5, against the default of 10.
                    m_scripts.Add(New Script(0, "snd_game_over", 5))
                    Dim utteranceCount As Integer = Random(3, 6)
                    Dim utterTime As Single = startTime
                    Dim usedUtterances As New List(Of Integer)
                    Dim uRoll As Integer
                    ' A roll that was already used is drawn again, so no line repeats. This
                    ' requires utteranceCount to stay at or below the pool size.
                    For i = 1 To utteranceCount
nRollKilledUtterance:
                        uRoll = Random(1, 18)
                        If usedUtterances.Contains(uRoll) Then GoTo nRollKilledUtterance
                        usedUtterances.Add(uRoll)
                        m_scripts.Add(New Script(utterTime, "snd_react_player_die" & uRoll))
                        utterTime += (Random(8, 15) * 0.1F)
                    Next
                    ' The closing line goes at utterTime, after the gap that follows the last
                    ' reaction.
                    uRoll = Random(1, 3)
                    m_scripts.Add(New Script(utterTime, "snd_react_player_die_breen" & uRoll))
                Case EScriptedDialogType.PlayerFailed
                    m_scripts.Add(New Script(0, "snd_game_over", 5))
                    m_scripts.Add(New Script(0, "snd_vox_fail"))
                    Dim utteranceCount As Integer = Random(2, 4)
                    ' The gman1 line plays 1.5 s in, and the reactions start 1.5 s after it, at
                    ' 3.0 s.
                    Dim utterTime As Single = startTime + 1.5
                    Dim usedUtterances As New List(Of Integer)
                    m_scripts.Add(New Script(utterTime, "snd_react_player_fail_gman1"))
                    utterTime += 1.5
                    Dim uRoll As Integer
                    For i = 1 To utteranceCount
nRollFailedUtterance:
                        ' The count drawn above is smaller than this pool, so the retry loop
                        ' always finds an unused number.
                        uRoll = Random(1, 7)
                        If usedUtterances.Contains(uRoll) Then GoTo nRollFailedUtterance
                        usedUtterances.Add(uRoll)
                        m_scripts.Add(New Script(utterTime, "snd_react_player_fail" & uRoll))
                        utterTime += (Random(8, 15) * 0.1F)
                    Next
                    ' Starting the roll at 2 keeps gman1, which already opened the sequence, from
                    ' playing twice.
                    uRoll = Random(2, 3)
                    m_scripts.Add(New Script(utterTime, "snd_react_player_fail_gman" & uRoll))
            Case EScriptedDialogType.MissionComplete
                    m_scripts.Add(New Script(0, "snd_vox_success"))
                    Dim utteranceCount As Integer = Random(4, 7)
                    Dim utterTime As Single = startTime + 1.5
                    Dim usedUtterances As New List(Of Integer)
                    For i = 1 To utteranceCount
nRollWinUtterance:
                        Dim uRoll As Integer = Random(1, 17)
                        If usedUtterances.Contains(uRoll) Then GoTo nRollWinUtterance
                        usedUtterances.Add(uRoll)
                        m_scripts.Add(New Script(utterTime, "snd_react_player_win" & uRoll))
                        utterTime += (Random(8, 15) * 0.1F)
                    Next
            Case EScriptedDialogType.StartLevel
                    ' Fixed opening: the first line at 1 s, one of two count lines at 2 s, and the
                    ' second line at 3 s, with encouragement lines starting at 3.5 s.
                    m_scripts.Add(New Script(startTime + 1, "snd_start_barney1"))
                    If Random(0, 1) = 1 Then
                        m_scripts.Add(New Script(startTime + 2, "snd_start_count1"))
                    Else
                        m_scripts.Add(New Script(startTime + 2, "snd_start_count2"))
                    End If
                    m_scripts.Add(New Script(startTime + 3, "snd_start_barney2"))

                    Dim utteranceCount As Integer = Random(2, 4)
                    Dim utterTime As Single = startTime + 3.5
                    Dim usedUtterances As New List(Of Integer)

                    For i = 1 To utteranceCount
nRollStartUtterance:
                        Dim uRoll As Integer = Random(1, 7)
                        If usedUtterances.Contains(uRoll) Then GoTo nRollStartUtterance
                        usedUtterances.Add(uRoll)
                        m_scripts.Add(New Script(utterTime, "snd_start_encourage" & uRoll))
                        utterTime += (Random(8, 15) * 0.1F)
                    Next
            Case EScriptedDialogType.RandomDialogue
                Dim dialogue As CConfig.Dialogue = g_config.RandomDialogue
                If dialogue IsNot Nothing Then
                    ' Each utterance time is an offset added to startTime. If no dialogue is
                    ' returned, m_scripts stays empty and the first Think removes the object.
                    For Each utterance In dialogue.utterances
                        m_scripts.Add(New Script(startTime + utterance.time, utterance.name))
                    Next
                End If
        End Select

        Me.SetNextThink(0.1F)
    End Sub

    Public Overrides Sub Think()
        Dim alreadyPlayedCount As Integer
        For Each dialogScript In m_scripts

            ' The test is strictly greater, so an entry timed for exactly the current time waits
            ' for the next poll.
            If g_elapsedTime > dialogScript.m_time Then
                If Not dialogScript.m_played Then
                    dialogScript.m_played = True
                    g_SoundManager.PlayStaticSound(dialogScript.m_sentence)
                Else
                    alreadyPlayedCount += 1
                End If
            End If
        Next
        ' Entries played during this pass aren't counted yet, so removal comes on a later poll, at
        ' least 0.1 s after the last line starts. An empty list gives 0 >= 0 and ends the object
        ' at once.
        If alreadyPlayedCount >= Me.m_scripts.Count Then
            Me.m_BRemoveMe = True
            ' Pushes the next Think far into the future once the object is flagged for removal.
            Me.SetNextThink(10000.0!)
        Else
            Me.SetNextThink(0.1F)
        End If
    End Sub

    ''' <summary>
    ''' One timed line. m_played turns True when Think plays it, so each entry sounds at most once.
    ''' </summary>
    Friend Class Script
        Public m_time As Single
        Public m_sentence As String
        Public m_volume As Integer
        Public m_played As Boolean
        Public Sub New(ByVal time As Single, ByVal sentence As String, Optional ByVal volume As Integer = 10)
            m_time = time
            m_sentence = sentence
            m_volume = volume
        End Sub
    End Class
End Class
