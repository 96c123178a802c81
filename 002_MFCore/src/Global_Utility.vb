''' <summary>
''' Groups static helpers for the core library: a debug-only console writer, a cycling color picker,
''' conversions between a 0 to 10 slider scale and a real range, a linear transform, and rounding to
''' a fixed number of decimals. It also exposes three shared events that code in this assembly
''' raises through the Friend helpers to report prompt text, progress and console messages to
''' whatever subscribes. The color picker keeps its position in one shared counter, so calls from
''' anywhere advance the same sequence until f_ResetColor starts it over. The Vector structure
''' converts to and from the DirectX Vector3.
''' </summary>
Public NotInheritable Class UTILITY
    Public Delegate Sub Event_PromptText1EventHandler(ByVal message As String)
    Public Delegate Sub Event_ProgressBarProgressEventHandler(ByVal val As Integer)
    Public Delegate Sub Event_ConsoleMessageEventHandler(ByVal message As String, ByVal classification As EConsoleMessageType)

    Public Shared Event Event_PromptText1 As Event_PromptText1EventHandler
    Public Shared Event Event_ProgressBarProgress As Event_ProgressBarProgressEventHandler
    Public Shared Event Event_ConsoleMessage As Event_ConsoleMessageEventHandler

    ''' <summary>
    ''' Last color position handed out; 0 means the next call returns the first color.
    ''' </summary>
    Private Shared colorindex As Integer = 0

    Public Shared Sub WriteLine(ByVal text As String)
        If g_DEBUG Then
            Console.WriteLine(text)
        End If
    End Sub

    ''' <summary>
    ''' Advances before choosing, so after a reset the sequence runs Beige through DeepPink, then
    ''' wraps back to Beige on the ninth call.
    ''' </summary>
    Public Shared Function f_NextColor() As Color
        colorindex += 1
        If colorindex > 8 Then colorindex = 1
        Select Case colorindex
            Case 1
                Return Color.Beige
            Case 2
                Return Color.Blue
            Case 3
                Return Color.Chocolate
            Case 4
                Return Color.Green
            Case 5
                Return Color.BlanchedAlmond
            Case 6
                Return Color.Purple
            Case 7
                Return Color.Salmon
            Case 8
                Return Color.DeepPink
            Case Else
                Return Color.BlueViolet
        End Select
    End Function

    Public Shared Sub f_ResetColor()
        colorindex = 0
    End Sub

    ''' <summary>
    ''' Maps a 0 to 10 value linearly onto min to max and clamps the result. With min 0, max 100 and
    ''' value 3 it gives 30, and value 12 gives 120, clamped to 100.
    ''' </summary>
    Public Shared Function f_Scale(ByVal min As Single, ByVal max As Single, ByVal value As Single) As Single
        Dim val As Single
        val = min + (value * (max - min)) / 10.0!
        If val > max Then
            val = max
        ElseIf val < min Then
            val = min
        End If
        Return val
    End Function

    ''' <summary>
    ''' Inverse of f_Scale: with min 0, max 100 and value 30 it gives 3, and CInt rounds to the
    ''' nearest whole number. If max equals min the division yields a non-finite number, which CInt
    ''' rejects with an OverflowException.
    ''' </summary>
    Public Shared Function f_UnScale(ByVal min As Single, ByVal max As Single, ByVal value As Single) As Integer
        Dim val As Integer
        val = CInt(10.0! * (value - min) / (max - min))
        If val > 10 Then
            val = 10
        ElseIf val < 0 Then
            val = 0
        End If
        Return val
    End Function

    ''' <summary>
    ''' With X1 0, X2 10, X3 5 and Y2 20 the ratio is 0.5, giving 10.
    ''' </summary>
    Public Shared Function f_LinearInterpolate(ByVal X1 As Single, ByVal X2 As Single, ByVal X3 As Single, ByVal Y2 As Single) As Single
        'Misnomer: No linear interpolation is happening here
        'This is really just a linear transform
        Return (X3 - X1) / (X2 - X1) * (Y2 - X1) + X1
    End Function

    ''' <summary>
    ''' Scales by 10 to the power of decimalPlaces, rounds with CInt and scales back. For example,
    ''' 1.23456 with 2 places gives 1.23, formatted without trailing zeros. Values whose scaled form
    ''' exceeds the Integer range throw an OverflowException.
    ''' </summary>
    Public Shared Function FormattedString(ByVal val As Single, ByVal decimalPlaces As Integer) As String
        Return Format(CSng(CInt((val * (10 ^ decimalPlaces))) / (10 ^ decimalPlaces)), "#######0.########")
    End Function

    ''' <summary>
    ''' RaiseEvent with no subscribers does nothing, so these raisers can be called before any
    ''' handler is attached.
    ''' </summary>
    Friend Shared Sub SetPromptText1(ByVal message As String)
        RaiseEvent Event_PromptText1(message)
    End Sub

    Friend Shared Sub SetProgressBarValue(ByVal val As Integer)
        RaiseEvent Event_ProgressBarProgress(val)
    End Sub

    Friend Shared Sub ConsoleMessage(ByVal message As String, ByVal classification As EConsoleMessageType)
        RaiseEvent Event_ConsoleMessage(message, classification)
    End Sub

End Class

Public Structure Vector
    Public x As Single
    Public y As Single
    Public z As Single

    Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        Me.x = x : Me.y = y : Me.z = z
    End Sub

    Public Function ToVector3() As Microsoft.DirectX.Vector3
        Return New Microsoft.DirectX.Vector3(x, y, z)
    End Function

    Public Shared Function FromVector3(ByVal vec As Microsoft.DirectX.Vector3) As Vector
        Return New Vector(vec.X, vec.Y, vec.Z)
    End Function

End Structure
