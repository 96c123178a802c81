' Loads a sectioned text configuration file into lookup tables of model paths, sound entries,
' numeric skill settings and dialogues, and answers lookups from them. ReadConfigFile walks the
' file line by line: f_LineType classifies each line, tag lines switch a parsing mode, and
' key=value lines are routed by that mode into the matching dictionary. Inside a dialogue block,
' each line goes both into the sound table and into the current Dialogue. Dialogue lines are
' stored as sound entries under generated names "blurbN", so the utterances returned by
' RandomDialogue are looked up through the same sound table. ReloadConfig clears everything and
' reads the file again, restoring the previous tables if the read throws.
Imports System.IO
Imports MFCore

Public Class CConfig

    Private Enum EMode
        None
        Model
        Sound
        SkillSetting
        Dialogue
    End Enum


    ''' <summary>
    ''' startPosition and endPosition stay 0 unless the value lists them. startTime is only filled
    ''' for entries read inside a dialogue block and stays 0 for entries from the sounds section.
    ''' </summary>
    Public Structure SoundEntry
        Public name As String
        Public path As String
        Public startPosition As Integer
        Public endPosition As Integer
        Public startTime As Single
    End Structure

    ''' <summary>
    ''' name is a key into the sound table (a generated blurbN name), and time is the start time
    ''' parsed from the same dialogue line.
    ''' </summary>
    Public Structure Utterance
        Public name As String
        Public time As Single
    End Structure

    Public Class Dialogue
        Public utterances As List(Of Utterance)

        Public Sub New()
            utterances = New List(Of Utterance)()
        End Sub
    End Class

    Public m_FileName As String

    Private m_modelPaths As Dictionary(Of String, String) = New Dictionary(Of String, String)()
    Private m_sounds As Dictionary(Of String, SoundEntry) = New Dictionary(Of String, SoundEntry)()
    Private m_skillSettings As Dictionary(Of String, Single) = New Dictionary(Of String, Single)
    Private m_dialogues As List(Of Dialogue) = New List(Of Dialogue)
    ''' <summary>
    ''' Counter for generated dialogue sound names. It only grows during a read, and ReloadConfig
    ''' resets it so that names restart at blurb0.
    ''' </summary>
    Private m_blurbCount As Integer

    ''' <summary>
    ''' Index returned by the previous RandomDialogue call, used to avoid picking the same dialogue
    ''' twice in a row; -1 means nothing has been picked yet.
    ''' </summary>
    Private m_lastDialogueIndex As Integer = -1
    Public ReadOnly Property RandomDialogue() As Dialogue
        Get
            If m_dialogues.Count > 0 Then
                Dim bGoodFound As Boolean = False
                ' With more than one dialogue, the loop redraws until the index differs from the
                ' last one. With exactly one dialogue, the first draw is accepted, so the loop
                ' cannot spin forever.
                While bGoodFound = False

                    bGoodFound = True
                    Dim index As Integer = Random(0, m_dialogues.Count - 1)
                    If m_dialogues.Count - 1 > 0 Then
                        If index = m_lastDialogueIndex Then bGoodFound = False
                    End If
                    m_lastDialogueIndex = index
                End While
                Return m_dialogues(m_lastDialogueIndex)
            End If
            ' When no dialogues are loaded, callers get Nothing and must check for it.
            Return Nothing
        End Get
    End Property

    Public Sub New(ByVal fileName As String)
        m_FileName = fileName
    End Sub

    Public Function GetModelPath(ByVal modelName As String) As String
        If m_modelPaths.ContainsKey(modelName) = True Then
            Return m_modelPaths.Item(modelName)
        End If
        Return Nothing
    End Function

    Public Function GetSound(ByVal name As String) As SoundEntry
        If m_sounds.ContainsKey(name) = True Then
            Return m_sounds.Item(name)
        End If
        ' Nothing converted to a structure yields a default SoundEntry, so a missing name gives a
        ' null name and path with zero positions rather than an error.
        Return Nothing
    End Function

    Public Function GetRandomSoundNameFromRoot(ByVal rootName As String) As String
        Dim names As New List(Of String)
        For Each s As String In m_sounds.Keys
            ' This is a substring match, not a prefix match: root "door" also matches
            ' "backdoor_open". String.Contains is case-sensitive.
            If s.Contains(rootName) Then
                names.Add(s)
            End If
        Next
        If names.Count > 0 Then
            Return names.Item(Random(0, names.Count - 1))
        End If
        ' An empty string, not Nothing, signals that no key contains the root.
        Return ""
    End Function

    Public Function GetSkillSetting(ByVal name As String) As Single
        If m_skillSettings.ContainsKey(name) Then
            Return m_skillSettings.Item(name)
        End If
        ' A missing setting is logged and read as 0, so callers cannot tell it apart from a
        ' configured 0.
        g_Console.AddMessage("No such skill setting: " & name, EConsoleMessageType.Error)
        Return 0
    End Function

    ''' <summary>
    ''' Returns True when the file was read to the end, and sError then stays empty. Per-line
    ''' problems are only logged to the console and skipped. A missing file, or an exception such as
    ''' a failed CInt in the sounds section, stops the read at that line, sets sError to the message
    ''' and returns False, keeping whatever entries were already added.
    ''' </summary>
    Public Function ReadConfigFile(ByRef sError As String) As Boolean
        sError = ""

        Dim nCurrentLine As Integer = 1
        ' Entries before the first recognised tag, and after any unrecognised tag or a closing
        ' dialogue tag, are read in mode None and ignored.
        Dim mode As EMode = EMode.None

        Dim textReader As StreamReader = Nothing
        Try
            If File.Exists(m_FileName) = False Then
                Throw New Exception("Unable to find:" & ControlChars.NewLine & m_FileName)
            End If

            textReader = New StreamReader(m_FileName)
            Dim line As String = textReader.ReadLine()
            Dim currentDialogue As Dialogue = Nothing
            While line IsNot Nothing
                Select Case f_LineType(line)
                    Case EConfigLineType.Empty
                    Case EConfigLineType.Comment
                    Case EConfigLineType.Entry
                        ' Splitting on every '=' means a value that itself contains '=' yields
                        ' more than two parts, and the line is rejected.
                        Dim keyValue() As String = line.Split({"="c})

                        If keyValue.Length <> 2 Then
                            g_Console.AddMessage("Error in configuration file at line number " & nCurrentLine, EConsoleMessageType.Warning)
                        Else
                            Dim sProp As String = keyValue(0).Trim
                            ' The key is trimmed but the value is not. Quotes are removed anywhere
                            ' in the value, so name="a.wav" stores a.wav, while name= a.wav keeps
                            ' the leading space.
                            Dim sVal As String = keyValue(1).Replace("""", "")

                            Select Case mode
                                Case EMode.Model
                                    If m_modelPaths.ContainsKey(sProp) = True Then
                                        g_Console.AddMessage("Duplicate entry in configuration file at line number " & nCurrentLine, EConsoleMessageType.Error)
                                    Else
                                        m_modelPaths.Add(sProp, sVal)
                                    End If

                                Case EMode.SkillSetting
                                    If m_skillSettings.ContainsKey(sProp) = True Then
                                        g_Console.AddMessage("Duplicate entry in configuration file at line number " & nCurrentLine, EConsoleMessageType.Error)
                                    Else
                                        Dim f As Single = 0
                                        If Single.TryParse(sVal, f) = True Then
                                            m_skillSettings.Add(sProp, f)
                                        Else
                                            g_Console.AddMessage(sProp & " invalid: must be single data type - line number " & nCurrentLine, EConsoleMessageType.Error)
                                        End If
                                    End If

                                Case EMode.Sound
                                    If m_sounds.ContainsKey(sProp) = True Then
                                        g_Console.AddMessage("Duplicate entry in configuration file at line number " & nCurrentLine, EConsoleMessageType.Error)
                                    Else
                                        Dim path As String
                                        Dim startPos As Integer = 0
                                        Dim endPos As Integer = 0
                                        ' A comma at position 0 is not treated as a separator, so
                                        ' the whole value becomes the path. Two or four parts keep
                                        ' the path and leave both positions at 0. For example,
                                        ' step="s.wav",100,900 gives path s.wav, startPosition 100
                                        ' and endPosition 900.
                                        If sVal.IndexOf(",") > 0 Then
                                            Dim parts() As String = sVal.Split({","c})
                                            path = parts(0)
                                            If parts.Length = 3 Then
                                                'Only three of these, due to the dialogue blah1...n thing
                                                startPos = CInt(parts(1))
                                                endPos = CInt(parts(2))
                                            End If
                                        Else
                                            path = sVal
                                        End If

                                        Dim entry As SoundEntry
                                        entry.name = sProp
                                        entry.path = path
                                        entry.startPosition = startPos
                                        entry.endPosition = endPos
                                        m_sounds.Add(sProp, entry)
                                    End If

                                Case EMode.Dialogue
                                    Dim entry As SoundEntry

                                    Dim newUtterance As Utterance
                                    Dim path As String
                                    Dim startPos As Integer
                                    Dim endPos As Integer
                                    Dim startTime As Single
                                    Dim badparse As Boolean = False

                                    ' Dialogue values need exactly four fields: path, start
                                    ' position, end position and start time. For example,
                                    ' hi="v.wav",0,4400,2.5 gives endPosition 4400 and an
                                    ' utterance time of 2.5. Unparseable numbers become 0 through
                                    ' TryParse, and an end position of 0 rejects the line.
                                    If sVal.IndexOf(",") > 0 Then
                                        Dim parts() As String = sVal.Split({","c})
                                        path = parts(0)
                                        If parts.Length = 4 Then
                                            Int32.TryParse(parts(1), startPos)
                                            Int32.TryParse(parts(2), endPos)
                                            Single.TryParse(parts(3), startTime)

                                        Else
                                            badparse = True
                                        End If

                                        'End of the string.
                                        If endPos = 0 Then badparse = True

                                        entry.name = sProp
                                        entry.path = path
                                        entry.startPosition = startPos
                                        entry.endPosition = endPos
                                        entry.startTime = startTime
                                    Else
                                        badparse = True
                                    End If

                                    If badparse = False Then
                                        'Rewrite the stored sProp.
                                        sProp = "blurb" & m_blurbCount.ToString
                                        m_blurbCount += 1
                                        m_sounds.Add(sProp, entry)

                                        newUtterance = New Utterance
                                        newUtterance.name = sProp
                                        newUtterance.time = startTime

                                        ' currentDialogue is not Nothing here, because the only
                                        ' way into Dialogue mode also creates it.
                                        currentDialogue.utterances.Add(newUtterance)
                                    Else
                                        g_Console.AddMessage("Bad dialogue in configuration file at line number " & nCurrentLine, EConsoleMessageType.Error)
                                    End If


                                Case EMode.None

                            End Select
                        End If
                    Case EConfigLineType.Tag
                        ' Tags must match exactly after lower-casing, with no surrounding spaces
                        ' or attributes. Any other line with angle brackets drops back to mode
                        ' None.
                        Select Case line.ToLower
                            Case "<models>"
                                mode = EMode.Model
                            Case "<sounds>"
                                mode = EMode.Sound
                            Case "<skillsettings>"
                                mode = EMode.SkillSetting
                            Case "<dialogue>"
                                mode = EMode.Dialogue
                                ' A dialogue is only added to m_dialogues when its closing tag is
                                ' reached, so a block left open at the end of the file is
                                ' discarded.
                                currentDialogue = New Dialogue()
                            Case "</dialogue>"
                                If currentDialogue IsNot Nothing Then
                                    m_dialogues.Add(currentDialogue)
                                End If
                                mode = EMode.None
                            Case Else
                                mode = EMode.None
                        End Select
                    Case EConfigLineType.Unknown
                        g_Console.AddMessage("Error in configuration file at line number " & nCurrentLine, EConsoleMessageType.Warning)
                End Select

                nCurrentLine += 1
                line = textReader.ReadLine()
            End While
        Catch ex As Exception
            sError = ex.Message
        Finally
            ' This runs on both success and failure, so the file handle is released even when the
            ' read throws.
            If textReader IsNot Nothing Then
                textReader.Close()
            End If
        End Try

        If sError = "" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks run in this order, so a line containing "//" anywhere is a comment even if it also
    ''' has '=', which hides an entry whose value contains two slashes. An entry containing '&lt;'
    ''' is still an entry. A line of only whitespace is not Empty and, lacking other markers, is
    ''' reported as Unknown.
    ''' </summary>
    Private Function f_LineType(ByVal sLine As String) As EConfigLineType
        If sLine.Length = 0 Then Return EConfigLineType.Empty
        If sLine.IndexOf("//") > -1 Then Return EConfigLineType.Comment
        If sLine.IndexOf("=") > -1 Then Return EConfigLineType.Entry
        If sLine.IndexOf("<") > -1 AndAlso sLine.IndexOf(">") > -1 Then Return EConfigLineType.Tag
        Return EConfigLineType.Unknown
    End Function


    ''' <summary>
    ''' ReadConfigFile writes straight into the member dictionaries. Copies are therefore taken
    ''' before clearing and added back if the read fails.
    ''' </summary>
    Public Sub ReloadConfig()
        Dim sError As String = ""

        Dim modelPathsBackup As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        For Each kvp As KeyValuePair(Of String, String) In m_modelPaths
            modelPathsBackup.Add(kvp.Key, kvp.Value)
        Next


        Dim soundsBackup As Dictionary(Of String, SoundEntry) = New Dictionary(Of String, SoundEntry)()
        For Each kvp As KeyValuePair(Of String, SoundEntry) In m_sounds
            soundsBackup.Add(kvp.Key, kvp.Value)
        Next

        Dim skillSettingsBackup As Dictionary(Of String, Single) = New Dictionary(Of String, Single)
        For Each kvp As KeyValuePair(Of String, Single) In m_skillSettings
            skillSettingsBackup.Add(kvp.Key, kvp.Value)
        Next

        ' The list is copied, but the Dialogue objects inside it are shared with the restored
        ' list. This is enough because a read only creates new Dialogue objects.
        Dim dialoguesBackup As List(Of Dialogue) = New List(Of Dialogue)(m_dialogues)
        Dim blurbCountBackup As Integer = m_blurbCount

        m_modelPaths.Clear()
        m_skillSettings.Clear()
        m_sounds.Clear()
        m_dialogues.Clear()
        ' Resetting the counter makes the reread generate names from blurb0 onward again, matching
        ' the cleared sound table.
        m_blurbCount = 0

        If ReadConfigFile(sError) = False Then
            g_Console.AddMessage(sError, EConsoleMessageType.Warning)
            ' A read that failed partway has already added some entries.
            m_modelPaths.Clear()
            m_sounds.Clear()
            m_skillSettings.Clear()
            For Each kvp As KeyValuePair(Of String, String) In modelPathsBackup
                m_modelPaths.Add(kvp.Key, kvp.Value)
            Next

            For Each kvp As KeyValuePair(Of String, SoundEntry) In soundsBackup
                m_sounds.Add(kvp.Key, kvp.Value)
            Next

            For Each kvp As KeyValuePair(Of String, Single) In skillSettingsBackup
                m_skillSettings.Add(kvp.Key, kvp.Value)
            Next

            m_dialogues.Clear()
            m_dialogues.AddRange(dialoguesBackup)
            ' Restoring the counter keeps later generated names in step with the restored blurb
            ' entries.
            m_blurbCount = blurbCountBackup
        Else
            g_Console.AddMessage("Config file reloaded successfully", EConsoleMessageType.Normal)
        End If

        modelPathsBackup.Clear()
        soundsBackup.Clear()
        skillSettingsBackup.Clear()
    End Sub
End Class
