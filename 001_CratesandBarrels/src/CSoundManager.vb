' Plays game audio through two engines: short effects go into DirectSound secondary buffers, and
' music is streamed by FMOD from a temporary MP3 file. The public effect methods push requests
' (play, menu play, stop, frequency change) onto a locked stack and return an integer id at once.
' A BackgroundWorker loop pops one request per 20 ms pass, owns the table of active buffers,
' applies pause changes and releases sounds that have ended. Initialize must run before Running is
' set True to start that loop, and Dispose shuts both engines down. Music calls act at once on the
' caller's thread, and an FMOD end callback restarts the track when it ends.
Imports MFCore
Imports System.IO
Imports System.Threading
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectSound
Imports System.ComponentModel

Public Class CSoundManager
    ''' <summary>
    ''' FMOD stream handle for the current music; -1 means no stream is open, and StopMP3 and
    ''' PlayStream only act when it is greater than 0.
    ''' </summary>
    Private m_stream As Integer = -1
    Private m_streamLength As Integer
    ''' <summary>
    ''' FMOD channel the music plays on; -1 means none, which PauseMP3 checks before touching FMOD.
    ''' </summary>
    Private m_channel As Integer = -1
    Public Delegate Sub TrackEndCallback(ByVal ptr As IntPtr, ByVal buff As IntPtr, ByVal len As Integer, ByVal param As Integer)
    ''' <summary>
    ''' Holds the delegate passed to FMOD so it stays referenced for as long as native code may call
    ''' it.
    ''' </summary>
    Private m_TrackEndCallback As TrackEndCallback

    'FMOD Declares
    Private Declare Function FSOUND_SetBufferSize Lib "fmod.dll" Alias "_FSOUND_SetBufferSize@4" (ByVal lenms As Integer) As Byte
    Private Declare Function FSOUND_Init Lib "fmod.dll" Alias "_FSOUND_Init@12" (ByVal mixrate As Integer, ByVal maxchannels As Integer, ByVal flags As Integer) As Byte
    Private Declare Function FSOUND_SetSFXMasterVolume Lib "fmod.dll" Alias "_FSOUND_SetSFXMasterVolume@4" (ByVal volume As Integer) As Integer
    Private Declare Function FSOUND_Close Lib "fmod.dll" Alias "_FSOUND_Close@0" () As Long
    Private Declare Function FSOUND_Stream_Stop Lib "fmod.dll" Alias "_FSOUND_Stream_Stop@4" (ByVal stream As Integer) As Byte
    Private Declare Function FSOUND_Stream_Close Lib "fmod.dll" Alias "_FSOUND_Stream_Close@4" (ByVal stream As Integer) As Byte
    Private Declare Function FSOUND_SetPaused Lib "fmod.dll" Alias "_FSOUND_SetPaused@8" (ByVal channel As Integer, ByVal Paused As Byte) As Byte
    Private Declare Function FSOUND_Stream_Open Lib "fmod.dll" Alias "_FSOUND_Stream_Open@16" (ByVal filename As String, ByVal mode As FSOUND_MODES, ByVal offset As Integer, ByVal length As Integer) As Integer
    Private Declare Function FSOUND_Stream_SetEndCallback Lib "fmod.dll" Alias "_FSOUND_Stream_SetEndCallback@12" (ByVal stream As Integer, ByVal callback As TrackEndCallback, ByVal userdata As Integer) As Byte
    Private Declare Function FSOUND_Stream_Play Lib "fmod.dll" Alias "_FSOUND_Stream_Play@8" (ByVal channel As Integer, ByVal stream As Integer) As Integer

    'Static sound system variables
    Private m_Device As Device
    ''' <summary>
    ''' Number of effect slots the worker searches and the number of FMOD channels requested in
    ''' Initialize.
    ''' </summary>
    Private Const MAX_SOUNDS As Integer = 32
    ''' <summary>
    ''' Next id handed out by the play methods; ids start at 0 and rise by one per accepted request.
    ''' </summary>
    Private m_nextSoundId As Integer
    Private WithEvents m_worker As BackgroundWorker
    ''' <summary>
    ''' Request queue shared by the caller threads and the worker; it is a stack, so the newest
    ''' pending request is handled first. Every access goes through m_stackLock.
    ''' </summary>
    Private m_soundStack As New Stack(Of CSoundStackEntry)
    Private m_stackLock As New Object
    ''' <summary>
    ''' Shared event raised from the worker loop with the id of an effect that reached its end, so
    ''' handlers run on the worker's thread.
    ''' </summary>
    Public Shared Event SoundFinished(ByVal index As Integer)
    Private Enum ESoundAction As Integer
        Play
        PlayMenu
        [Stop]
        ChangeFrequency
    End Enum
    Private Enum ESoundType As Integer
        Generic
        Menu
    End Enum
    ''' <summary>
    ''' One active effect: its DirectSound buffer, an optional byte cut-off, the id the caller got
    ''' back, and whether it loops, so the loop can restart it the same way after a pause.
    ''' </summary>
    Private Class CSound
        Public m_soundType As ESoundType = ESoundType.Generic
        Public m_buffer As SecondaryBuffer
        ''' <summary>
        ''' Byte position after which the worker stops the sound; 0 means play to the natural end.
        ''' </summary>
        Public m_endBytes As Integer
        Public m_index As Integer
        Public m_looping As Boolean
        Public Sub New(ByVal buff As SecondaryBuffer, ByVal endBytes As Integer, ByVal index As Integer)
            m_buffer = buff
            m_endBytes = endBytes
            m_index = index
        End Sub

    End Class
    ''' <summary>
    ''' Slot table read and written only by the worker loop; Nothing marks a free slot.
    ''' </summary>
    Private m_staticSounds(MAX_SOUNDS) As CSound
    ''' <summary>
    ''' One queued request; which fields matter depends on m_action (Stop uses only m_index,
    ''' ChangeFrequency uses m_index and m_Frequency).
    ''' </summary>
    Private Class CSoundStackEntry
        Public m_soundEntry As CConfig.SoundEntry
        Public m_index As Integer
        Public m_owner As CBaseObject
        Public m_looping As Boolean = False
        Public m_action As ESoundAction
        Public m_volume As Integer
        Public m_Frequency as Integer
        Public m_position As Vector3
    End Class
    Private m_paused As Boolean = False
    ''' <summary>
    ''' DirectSound volume (hundredths of a decibel, 0 is full level, negative attenuates) applied
    ''' to each effect right after it starts.
    ''' </summary>
    Private m_effectsVolume As Integer = 0

    Public WriteOnly Property EffectsVolume() As Integer
        Set(ByVal value As Integer)
            ' The result is used only for effects started afterwards; buffers already playing keep
            ' their volume.
            m_effectsVolume = LinearInterpolate(0, value, 10, -3000, 0) 'clamping to 0 prevents "clipping distortion"

            Console.WriteLine(m_effectsVolume)
        End Set
    End Property

    Public WriteOnly Property MusicVolume() As Integer
        Set(ByVal Value As Integer)
            'is super value check necessary?
            If Value >= 0 And Value <= 255 Then
                FSOUND_SetSFXMasterVolume(Value)
            End If
        End Set
    End Property

    'INTERFACE FUNCTIONS
    Public Function Initialize(ByRef err As Exception) As Boolean
        ' On any failure the exception is returned through err and the method returns False,
        ' leaving later steps undone.
        Try
            'initialize the static sound device
            m_Device = New Device
            Dim deviceInfo As Caps = m_Device.Caps
            ' Priority cooperative level is bound to the main form, so that form must exist before
            ' this call.
            m_Device.SetCooperativeLevel(g_BaseForm, CooperativeLevel.Priority)

            'initialize fmod
            FSOUND_SetBufferSize(100)
            If FSOUND_Init(44100, MAX_SOUNDS, 0) = 0 Then Throw New Exception("Unable to initialize FMOD.dll")

            ' The worker is only created here; setting Running to True starts
            ' MaintainSoundStreams.
            m_worker = New BackgroundWorker()
            m_worker.WorkerReportsProgress = True
            m_worker.WorkerSupportsCancellation = True
        Catch ex As Exception
            err = ex
            Return False
        End Try

        Return True
    End Function

    Public Property Running() As Boolean
        Get
            ' True only while the worker loop is running; False before Initialize or after it has
            ' stopped.
            If (Not (m_worker Is Nothing)) AndAlso (m_worker.IsBusy) Then
                Return True
            End If

            Return False
        End Get

        Set(ByVal value As Boolean)
            If value Then
                If (Not (m_worker Is Nothing)) AndAlso (Not (m_worker.IsBusy)) Then
                    m_worker.RunWorkerAsync()
                End If
            Else
                If (Not (m_worker Is Nothing)) AndAlso (m_worker.IsBusy) Then
                    ' Cancellation is cooperative: the loop sees it only at the end of its current
                    ' pass, after at most one request and a 20 ms sleep.
                    m_worker.CancelAsync()
                End If
            End If
        End Set
    End Property

    Public Property PausePlayback() As Boolean
        Get
            Return m_paused
        End Get
        Set(ByVal value As Boolean)
            ' Only the flag changes here; the worker applies it on its next pass by comparing it
            ' with the state it last applied.
            m_paused = value
        End Set
    End Property

    Public Sub Dispose()
        If Not (m_Device Is Nothing) Then
            m_Device.Dispose()
        End If

        ' Closes FMOD after the DirectSound device; CancelAsync below only asks the loop to end
        ' and does not wait for it.
        FSOUND_Close()

        'dispose worker
        If Not (m_worker Is Nothing) Then
            m_worker.CancelAsync()
            m_worker.Dispose()
        End If
    End Sub

    'WORKER METHOD
    Private Sub MaintainSoundStreams(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles m_worker.DoWork
        ' Runs until cancelled; each pass handles at most one queued request, then pause changes,
        ' then finished sounds, then sleeps 20 ms.
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)

        Dim bCancel As Boolean = False
        Dim index As Integer
        ' Pause state this loop last applied, so pausing or resuming happens once per change of
        ' m_paused and not on every pass.
        Dim bPaused As Boolean = False
        Dim entry As CSoundStackEntry = Nothing
        Do
            SyncLock (m_stackLock)
                If (Not (m_soundStack.Count = 0)) Then
                    ' The pop happens under the lock, but the request is then carried out outside
                    ' it so callers are not blocked while buffers are built.
                    entry = m_soundStack.Pop()
                End If
            End SyncLock

            If (Not (entry Is Nothing)) Then
                Select Case entry.m_action
                    Case ESoundAction.Play, ESoundAction.PlayMenu
                        Try
                            Dim desc As BufferDescription = New BufferDescription()

                            'find avalialable buffer
                            For index = 0 To MAX_SOUNDS - 1
                                ' Takes the first free slot; if none is free the loop runs to
                                ' completion and leaves index equal to MAX_SOUNDS.
                                If (m_staticSounds(index) Is Nothing) Then Exit For
                            Next

                            If (index = MAX_SOUNDS) Then
                                ' Progress value 25 is shown as a warning by
                                ' m_worker_ProgressChanged; 50 is shown as an error.
                                worker.ReportProgress(25, "Exceeded available static sound buffers")
                            Else
                                'get the stream to the sound
                                Dim strm As MemoryStream = GetSoundStream(entry.m_soundEntry.path)
                                If Not (strm Is Nothing) Then
                                    'create the buffer
                                    Dim endByte As Integer = 0
                                    ' endPosition is a percentage of the stream length and is used
                                    ' only from 1 to 99; e.g. a 200000-byte stream with
                                    ' endPosition 75 gives endByte 150000, and the check below
                                    ' stops the sound once PlayPosition passes it.
                                    If entry.m_soundEntry.endPosition < 100 AndAlso entry.m_soundEntry.endPosition > 0 Then
                                        endByte = (0.01 * strm.Length) * entry.m_soundEntry.endPosition
                                    End If
                                    Dim soundType As ESoundType = ESoundType.Generic
                                    If entry.m_action = ESoundAction.PlayMenu Then soundType = ESoundType.Menu

                                    ' Volume and frequency control must be requested when the
                                    ' buffer is created, or the Volume and Frequency settings
                                    ' below cannot be used on it.
                                    desc.ControlVolume = True
                                    desc.ControlFrequency = True
                                    m_staticSounds(index) = New CSound(New SecondaryBuffer(strm, desc, m_Device), endByte, entry.m_index)
                                    m_staticSounds(index).m_soundType = soundType
                                    ' PlayStaticSoundWAV and PlayMenuSound leave m_Frequency at 0,
                                    ' which differs from 44100 and is written to the buffer;
                                    ' DirectSound treats 0 as the buffer's original rate.
                                    If entry.m_Frequency <> 44100 Then
                                        m_staticSounds(index).m_buffer.Frequency = entry.m_Frequency
                                    End If
                                    ' startPosition is also a percentage: 25 on a 200000-byte
                                    ' stream starts playback at byte 50000.
                                    If entry.m_soundEntry.startPosition > 0 AndAlso entry.m_soundEntry.startPosition < 100 Then
                                        m_staticSounds(index).m_buffer.SetCurrentPosition((strm.Length * entry.m_soundEntry.startPosition * 0.01))
                                    End If

                                    'Play the sound
                                    If entry.m_looping Then
                                        m_staticSounds(index).m_buffer.Play(0, BufferPlayFlags.Looping)
                                        m_staticSounds(index).m_looping = True
                                    Else
                                        m_staticSounds(index).m_buffer.Play(0, 0)
                                    End If
                                    ' Volume is set after Play starts, from the current effects
                                    ' volume; the request's m_volume is not read here.
                                    m_staticSounds(index).m_buffer.Volume = m_effectsVolume
                                    strm.Dispose()
                                    strm = Nothing
                                Else
                                    worker.ReportProgress(50, "Unable to find sound: " & entry.m_soundEntry.name)
                                End If
                            End If
                        Catch ex As Exception
                            ' Any DirectSound error while building or starting the buffer is
                            ' reported as an error and the loop carries on with the next pass.
                            worker.ReportProgress(50, "Unable to play sound: " & entry.m_soundEntry.name & ": " & ex.Message)
                        End Try
                    Case ESoundAction.Stop
                        Dim stopAll = False
                        ' Id -1 (sent by StopAllSounds) stops every slot; otherwise only slots
                        ' with a matching id are freed.
                        If (entry.m_index = -1) Then stopAll = True
                        For index = 0 To MAX_SOUNDS - 1
                            If (Not (m_staticSounds(index) Is Nothing)) AndAlso (m_staticSounds(index).m_index = entry.m_index Or stopAll) Then
                                ' Stopped sounds are released without raising SoundFinished,
                                ' unlike sounds that end on their own.
                                m_staticSounds(index).m_buffer.Stop()
                                m_staticSounds(index).m_buffer.Dispose()
                                m_staticSounds(index) = Nothing
                            End If
                        Next
                    Case ESoundAction.ChangeFrequency
                        For index = 0 To MAX_SOUNDS - 1
                            If (Not (m_staticSounds(index) Is Nothing)) Then
                                ' Ids are unique per request, so the search ends at the first
                                ' match.
                                If (m_staticSounds(index).m_index = entry.m_index) Then
                                    m_staticSounds(index).m_buffer.Frequency = entry.m_Frequency
                                    Exit For
                                End If
                            End If
                        Next
                End Select

                ' Cleared so the same request is not handled again on the next pass, when the
                ' stack may be empty.
                entry = Nothing
            End If

            'handle pause
            If bPaused <> m_paused Then
                bPaused = m_paused
                If (m_paused) Then

                    'pause mp3
                    PauseMP3(True)

                    'pause sounds
                    For index = 0 To MAX_SOUNDS - 1
                        If (Not (m_staticSounds(index) Is Nothing)) Then
                            If (m_staticSounds(index).m_buffer.Status.Playing = True) Then
                                ' DirectSound Stop keeps the play position, so the resume branch
                                ' can carry on from where each sound stopped.
                                m_staticSounds(index).m_buffer.Stop()
                            End If
                        End If
                    Next
                Else

                    'resume mp3
                    PauseMP3(False)

                    'resume sounds
                    For index = 0 To MAX_SOUNDS - 1
                        If (Not (m_staticSounds(index) Is Nothing)) Then
                            ' Restarts every occupied slot with its original looping flag.
                            If (m_staticSounds(index).m_looping) Then
                                m_staticSounds(index).m_buffer.Play(0, BufferPlayFlags.Looping)
                            Else
                                m_staticSounds(index).m_buffer.Play(0, 0)
                            End If
                        End If
                    Next
                End If
            End If

            'check playing sounds
            Try
                ' Frees slots whose sound has ended; any exception aborts the rest of this scan
                ' silently and it is retried on the next pass.
                For index = 0 To MAX_SOUNDS - 1
                    If Not m_staticSounds(index) Is Nothing Then
                        If m_staticSounds(index).m_buffer.Status.Playing Then
                            If m_staticSounds(index).m_endBytes > 0 Then
                                ' Sounds with a cut-off are stopped early once the play cursor
                                ' passes it and reported as finished.
                                If m_staticSounds(index).m_buffer.PlayPosition > m_staticSounds(index).m_endBytes Then
                                    m_staticSounds(index).m_buffer.Stop()
                                    m_staticSounds(index).m_buffer.Dispose()
                                    RaiseEvent SoundFinished(m_staticSounds(index).m_index)
                                    m_staticSounds(index) = Nothing
                                End If
                            End If
                        Else

                            ' While paused, stopped sounds are expected; a stopped Menu sound is
                            ' released without raising SoundFinished, and other sounds are kept so
                            ' resuming can restart them.
                            If m_paused Then
                                If m_staticSounds(index).m_soundType = ESoundType.Menu Then
                                    m_staticSounds(index).m_buffer.Dispose()
                                    m_staticSounds(index) = Nothing
                                End If
                            Else
                                ' Not paused and not playing means the sound ended normally, so
                                ' its id is reported before the slot is freed.
                                RaiseEvent SoundFinished(m_staticSounds(index).m_index)
                                m_staticSounds(index).m_buffer.Dispose()
                                m_staticSounds(index) = Nothing
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try

            Thread.Sleep(20)

            If (worker.CancellationPending) Then
                bCancel = True
            End If
        Loop Until (bCancel)
    End Sub

    ''' <summary>
    ''' Queues a file path directly without a config lookup; the returned id can be passed to
    ''' StopSound or ChangeSoundFrequency.
    ''' </summary>
    Public Function PlayStaticSoundWAV(ByVal pathName As String, ByVal volume As Integer, ByVal looped As Boolean) As Integer
        'File path specified
        'Create an empty sound entry
        Dim se As CConfig.SoundEntry
        se.name = "empty"
        se.path = pathName

        Dim sse As CSoundStackEntry = New CSoundStackEntry
        sse.m_soundEntry = se
        sse.m_owner = Nothing
        sse.m_index = m_nextSoundId
        sse.m_action = ESoundAction.Play
        sse.m_volume = volume
        sse.m_looping = looped

        SyncLock (m_stackLock)
            m_soundStack.Push(sse)
        End SyncLock

        ' The counter is advanced outside the lock, so the id is meant to be taken from one caller
        ' thread at a time.
        m_nextSoundId += 1
        Return (m_nextSoundId - 1)
    End Function

    Public Function PlayStaticSound(ByVal configName As String, Optional ByVal volume As Integer = 10, Optional ByVal looped As Boolean = False, Optional ByVal frequency As Integer = 0) As Integer

        'find the sound in the config
        Dim se As CConfig.SoundEntry = g_config.GetSound(configName)
        ' An empty name from the config lookup means the sound is unknown; then nothing is queued
        ' and -1 is returned. Callers should check for -1, since StopSound(-1) stops every effect.
        If Not (se.name = "") Then
            Dim sse As CSoundStackEntry = New CSoundStackEntry
            sse.m_soundEntry = se
            sse.m_owner = Nothing
            sse.m_index = m_nextSoundId
            sse.m_action = ESoundAction.Play
            sse.m_volume = volume
            sse.m_looping = looped
            sse.m_Frequency = frequency

            SyncLock (m_stackLock)
                m_soundStack.Push(sse)
            End SyncLock

            m_nextSoundId += 1
            Return (m_nextSoundId - 1)
        Else
            g_Console.AddMessage("Unknown sound: " & configName, EConsoleMessageType.Error)

            'failed
            Return (-1)
        End If
    End Function
    Public Function PlayRandomStaticSound(ByVal rootConfigName As String, Optional ByVal volume As Integer = 10, Optional ByVal looped As Boolean = False, Optional ByVal frequency As Integer = 0) As Integer
        ' Picks a sound name from the config under the given root and plays it with the same rules
        ' and return value as PlayStaticSound.
        Return PlayStaticSound(g_config.GetRandomSoundNameFromRoot(rootConfigName), volume, looped, frequency)
    End Function
    ''' <summary>
    ''' Menu sounds are queued as PlayMenu so the worker marks them as Menu and drops them, not
    ''' keeps them, once stopped during a pause.
    ''' </summary>
    Public Function PlayMenuSound(ByVal configName As String, Optional ByVal volume As Integer = 10) As Integer

        'find the sound in the config
        Dim se As CConfig.SoundEntry = g_config.GetSound(configName)
        If Not (se.name = "") Then
            Dim sse As CSoundStackEntry = New CSoundStackEntry
            sse.m_soundEntry = se
            sse.m_owner = Nothing
            sse.m_index = m_nextSoundId
            sse.m_action = ESoundAction.PlayMenu
            sse.m_volume = volume

            SyncLock (m_stackLock)
                m_soundStack.Push(sse)
            End SyncLock

            m_nextSoundId += 1
            Return (m_nextSoundId - 1)
        Else
            g_Console.AddMessage("Unknown sound: " & configName, EConsoleMessageType.Error)

            'failed
            Return (-1)
        End If
    End Function

    ''' <summary>
    ''' Queues the stop; the sound keeps playing until the worker reaches this request, and -1 stops
    ''' all effects.
    ''' </summary>
    Public Sub StopSound(ByVal index As Integer)
        Dim entry As CSoundStackEntry = New CSoundStackEntry
        entry.m_action = ESoundAction.Stop
        entry.m_index = index
        SyncLock (m_stackLock)
            m_soundStack.Push(entry)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applied by the worker to the first slot holding this id; if the sound has already finished,
    ''' the request has no effect.
    ''' </summary>
    Public Sub ChangeSoundFrequency(ByVal index As Integer, ByVal freq As Integer)
        Dim entry As CSoundStackEntry = New CSoundStackEntry
        entry.m_action = ESoundAction.ChangeFrequency
        entry.m_index = index
        entry.m_Frequency = freq
        SyncLock (m_stackLock)
            m_soundStack.Push(entry)
        End SyncLock
    End Sub
    Public Sub StopAllSounds()
        ' Effects stop through the queue, while the music stops at once on this thread.
        StopSound(-1)
        StopMP3()
    End Sub
    Public Sub PlayMP3(ByVal configName As String, Optional ByVal crossfade As Boolean = False)
        'find the sound in the config
        Dim se As CConfig.SoundEntry = g_config.GetSound(configName)
        ' An empty name from the config lookup means no such entry; a warning is logged and
        ' nothing changes.
        If se.name = "" Then
            g_Console.AddMessage("Unable to find MP3: " & configName, EConsoleMessageType.Warning)
            Exit Sub
        End If

        'gets the audio file from the media library/disk and turns it into a memorystream
        Dim MPstream As MemoryStream = GetSoundStream(se.path)
        Dim fstream As FileStream = Nothing
        Dim nameCodeSum As Integer

        'does it exist and play if so
        If MPstream IsNot Nothing Then
            Try
                'stop any music currently playing
                StopMP3()

                'We take the name of the media file in the config script, convert it to "TEMPCANDB**.mp3" where
                'the * is a number equivalent to each letter added together that represents the name in the config script
                'this allows us to have the script play various MP3's back to back at different times while only writing
                'one file, so that the drive doesn't have to deal with a lot of files.
                For Each c As Char In se.name.ToCharArray
                    ' The file name depends on the sum of the character codes: a name "ab" gives
                    ' 97 + 98 = 195, so TEMPCANDB195.mp3; names with the same letters share one
                    ' file.
                    nameCodeSum += Asc(c)
                Next

                'gets the exact spot to write the audio file we use to play
                Dim tempFilePath As String = g_InstallDirectory & "\cache\TEMPCANDB" & nameCodeSum & ".mp3"
                ' FileMode.Create replaces any earlier file of the same name.
                fstream = New FileStream(tempFilePath, FileMode.Create, FileAccess.Write)

                'pulls the memory stream into the file
                MPstream.WriteTo(fstream)
                ' The file is closed before FMOD opens it by path.
                fstream.Close()

                ' play the music with FMOD
                If (m_channel > 0) AndAlso (m_stream > 0) Then StopMP3()
                m_stream = FSOUND_Stream_Open(tempFilePath, FSOUND_MODES.FSOUND_NORMAL, 0, 0)
                ' A failed open leaves m_stream at 0 or below, so PlayStream returns False and the
                ' catch logs a warning.
                If Not PlayStream() Then Throw New Exception
            Catch ex As Exception
                g_Console.AddMessage("Unable to play MP3: " & se.name, EConsoleMessageType.Warning)
            End Try

            'releases the memory stream
            If MPstream IsNot Nothing Then
                MPstream.Dispose()
                MPstream = Nothing
            End If
            'releases the read/write file
            If fstream IsNot Nothing Then
                fstream.Dispose()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when an open stream is playing on a channel above 0; the callback is
    ''' registered again on every call, including replays from Callback_TrackEnd.
    ''' </summary>
    Private Function PlayStream() As Boolean
        If m_stream > 0 Then

            ' set up the end call
            m_TrackEndCallback = New TrackEndCallback(AddressOf Callback_TrackEnd)
            FSOUND_Stream_SetEndCallback(m_stream, m_TrackEndCallback, 0)

            ' play the stream
            m_channel = FSOUND_Stream_Play(-1, m_stream)
            If m_channel > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    Public Sub StopMP3()
        Try
            'SAFER IF CHECKS TO MAKE SURE NONE OF THESE CALLS FAIL
            If m_stream > 0 Then

                'order is crucial here. Must stop first, then clean and close
                If FSOUND_Stream_Stop(m_stream) = 0 Then
                    'kick out
                    'throw an error
                    Throw New Exception
                End If

                ' Runs only when the stop succeeded; any zero return skips the reset below,
                ' keeping the old handles and logging a warning.
                If FSOUND_Stream_Close(m_stream) = 0 Then
                    'throw an error
                    Throw New Exception

                End If

                'NOTE: Safetys are in place in FMOD already, but for our own implementation of users, we check here as well. I.E. -1 can break if they do not, so we should always check
                m_channel = -1
                m_stream = -1

            End If

        Catch ex As Exception
            g_Console.AddMessage("Unable to stop music", EConsoleMessageType.Warning)
        End Try

    End Sub
    Public Sub PauseMP3(ByVal pause As Boolean)
        'WARNING, the way the pause function "MESSES" with FMOD, will cause an "AccessVoilation" if the pause function is randomly called repeatedly again and again. So handle it with care.


        Try
            ' Does nothing when no music channel is recorded, so it can be called by the worker
            ' even if no music was started.
            If m_channel <> -1 Then

                If pause Then
                    FSOUND_SetPaused(m_channel, 1)
                Else
                    FSOUND_SetPaused(m_channel, 0)
                End If
            End If
        Catch ex As Exception
            g_Console.AddMessage("Unable to pause music", EConsoleMessageType.Warning)
        End Try

    End Sub


    'CALLBACKS CHANCE TO RUN ON SEPERATE THREAD...CRASHES?
    Private Sub Callback_TrackEnd(ByVal ptr As IntPtr, ByVal buff As IntPtr, ByVal len As Integer, ByVal param As Integer)

        'OK, attempt playing again at END OF TRACK
        PlayStream()
    End Sub
    Private Sub m_worker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles m_worker.ProgressChanged
        ' Maps the progress values used by the worker to console message types: 25 warning, 50
        ' error, anything else normal.
        Select Case e.ProgressPercentage
            Case 25
                g_Console.AddMessage(e.UserState.ToString, EConsoleMessageType.Warning)
            Case 50
                g_Console.AddMessage(e.UserState.ToString, EConsoleMessageType.Error)
            Case Else
                g_Console.AddMessage(e.UserState.ToString, EConsoleMessageType.Normal)
        End Select
    End Sub

    'GET STREAM INTO MEMORY FROM FILE SYSTEM PATH (OR FROM MEDIA LIBRARY IF EMBEDDED)
    Private Function GetSoundStream(ByVal path As String) As MemoryStream
        'check media library object is holding the sound
        Dim strm As MemoryStream = CMediaLibrary.GetSoundMemoryStream(path)

        If (strm Is Nothing) Then

            'try getting the stream from the file
            Dim absoluteFilename As String = g_InstallDirectory & "\" & "media\sounds\" & path
            absoluteFilename = absoluteFilename.Replace("/", "\")
            If (IO.File.Exists(absoluteFilename)) Then

                'convert file to stream
                strm = New MemoryStream()
                Dim buffer(1023) As Byte
                Using fs As FileStream = IO.File.OpenRead(absoluteFilename)
                    ' Copies the file in 1024-byte blocks until Read returns 0.
                    Dim count As Integer = fs.Read(buffer, 0, 1024)
                    While (count > 0)
                        strm.Write(buffer, 0, count)
                        count = fs.Read(buffer, 0, 1024)
                    End While
                    ' Rewound so the caller reads the sound data from the beginning.
                    strm.Position = 0
                End Using
            End If
        End If

        ' Nothing when the sound is neither in the media library nor on disk; callers treat that
        ' as "sound not found".
        Return (strm)
    End Function
End Class
