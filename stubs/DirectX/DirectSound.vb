' Stands in for Managed DirectX 1.1 DirectSound (Microsoft.DirectX.DirectSound). No sound is made:
' a secondary buffer reads its WAV header and counts as playing for the length of its sound (at
' its current frequency), then stops, unless it loops.

Namespace Microsoft.DirectX.DirectSound

    Public Enum CooperativeLevel
        Priority = 2
    End Enum

    <Flags()>
    Public Enum BufferPlayFlags
        [Default] = 0
        Looping = 1
    End Enum

    Public Class Caps
        ''' <summary>
        ''' Caps has no members here, while the DirectSound Caps reports the device's hardware
        ''' capabilities such as buffer counts and memory.
        ''' </summary>
        Friend Sub New()
        End Sub
    End Class

    Public Class Device
        Implements IDisposable

        Private m_caps As New Caps

        Public Sub New()
        End Sub

        Public ReadOnly Property Caps() As Caps
            Get
                Return m_caps
            End Get
        End Property

        ''' <summary>
        ''' Does nothing in this stub, while DirectSound ties the device's sound focus to the owner
        ''' window and expects this call before buffers play.
        ''' </summary>
        Public Sub SetCooperativeLevel(ByVal owner As System.Windows.Forms.Control, ByVal level As CooperativeLevel)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class BufferDescription
        Public Property ControlVolume As Boolean
        Public Property ControlFrequency As Boolean
    End Class

    Public Structure BufferStatus
        Private m_playing As Boolean

        Friend Sub New(ByVal playing As Boolean)
            m_playing = playing
        End Sub

        Public ReadOnly Property Playing() As Boolean
            Get
                Return m_playing
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' The play cursor is worked out from the clock: bytes of the sound's data advance at its
    ''' average byte rate, scaled by Frequency over the file's sample rate (0 is the file's own).
    ''' Stop keeps the cursor where it is, so a later Play resumes there.
    ''' </summary>
    Public Class SecondaryBuffer
        Implements IDisposable

        Private m_dataLength As Integer
        Private m_samplesPerSecond As Integer
        Private m_averageBytesPerSecond As Integer
        Private m_blockAlign As Integer
        Private m_frequency As Integer
        Private m_volume As Integer
        Private m_playing As Boolean
        Private m_looping As Boolean
        Private m_startPosition As Double
        Private m_clock As New Diagnostics.Stopwatch

        ''' <summary>
        ''' Reads the RIFF WAVE header from the stream's current position; a stream that is no
        ''' WAV file throws.
        ''' </summary>
        Public Sub New(ByVal source As IO.Stream, ByVal desc As BufferDescription, ByVal parent As Device)
            ' desc and parent are ignored here, so Volume or Frequency can be set on a buffer made
            ' without ControlVolume or ControlFrequency, which DirectSound refuses.
            Dim reader As New IO.BinaryReader(source)
            If Text.Encoding.ASCII.GetString(reader.ReadBytes(4)) <> "RIFF" Then Throw New ArgumentException("The stream is no WAV file.")
            reader.ReadInt32()
            If Text.Encoding.ASCII.GetString(reader.ReadBytes(4)) <> "WAVE" Then Throw New ArgumentException("The stream is no WAV file.")
            Dim haveFormat As Boolean = False
            Do
                If source.Position + 8 > source.Length Then Throw New ArgumentException("The WAV file has no data chunk.")
                Dim chunkId As String = Text.Encoding.ASCII.GetString(reader.ReadBytes(4))
                Dim chunkSize As Integer = reader.ReadInt32()
                If chunkId = "fmt " Then
                    reader.ReadInt16()
                    reader.ReadInt16()
                    m_samplesPerSecond = reader.ReadInt32()
                    m_averageBytesPerSecond = reader.ReadInt32()
                    m_blockAlign = reader.ReadInt16()
                    source.Seek(chunkSize - 14 + (chunkSize And 1), IO.SeekOrigin.Current)
                    haveFormat = True
                ElseIf chunkId = "data" Then
                    If Not haveFormat Then Throw New ArgumentException("The WAV file has no format chunk.")
                    m_dataLength = chunkSize
                    Exit Do
                Else
                    source.Seek(chunkSize + (chunkSize And 1), IO.SeekOrigin.Current)
                End If
            Loop
        End Sub

        Private Function CurrentPosition() As Double
            If Not m_playing Then Return m_startPosition
            Dim rate As Double = m_averageBytesPerSecond
            If m_frequency <> 0 Then rate = rate * m_frequency / m_samplesPerSecond
            Dim position As Double = m_startPosition + m_clock.Elapsed.TotalSeconds * rate
            If m_looping Then
                If m_dataLength > 0 Then position = position Mod m_dataLength
            ElseIf position >= m_dataLength Then
                m_playing = False
                m_clock.Reset()
                m_startPosition = 0
                position = 0
            End If
            Return position
        End Function

        Private Sub Rebase()
            m_startPosition = CurrentPosition()
            m_clock.Reset()
            If m_playing Then m_clock.Start()
        End Sub

        Public ReadOnly Property Status() As BufferStatus
            Get
                CurrentPosition()
                Return New BufferStatus(m_playing)
            End Get
        End Property

        Public ReadOnly Property PlayPosition() As Integer
            Get
                Return CInt(Math.Floor(CurrentPosition() / m_blockAlign)) * m_blockAlign
            End Get
        End Property

        Public Sub SetCurrentPosition(ByVal newPosition As Integer)
            Rebase()
            m_startPosition = newPosition
        End Sub

        Public Property Frequency() As Integer
            Get
                Return m_frequency
            End Get
            Set(ByVal value As Integer)
                Rebase()
                m_frequency = value
            End Set
        End Property

        Public Property Volume() As Integer
            Get
                Return m_volume
            End Get
            Set(ByVal value As Integer)
                ' Any value is kept here, while DirectSound accepts only -10000 to 0 hundredths of
                ' a decibel.
                m_volume = value
            End Set
        End Property

        Public Sub Play(ByVal priority As Integer, ByVal flags As BufferPlayFlags)
            Rebase()
            m_looping = (flags And BufferPlayFlags.Looping) <> 0
            m_playing = True
            m_clock.Reset()
            m_clock.Start()
        End Sub

        Public Sub [Stop]()
            Rebase()
            m_playing = False
            m_clock.Reset()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_playing = False
            m_clock.Reset()
        End Sub
    End Class

End Namespace
