''' <summary>
''' A splash form shows the application's major and minor version, a status line and a marquee
''' progress bar that other threads can drive. SetStatusText, PauseProgressBar and RemoveTopLevel
''' each check InvokeRequired and, when called off the form's thread, re-invoke themselves on that
''' thread through a matching delegate. Pausing sets the marquee interval to Integer.MaxValue
''' milliseconds, so the bar stays still, and resuming restores it to 40. RemoveTopLevel hides the
''' form without closing it.
''' </summary>
Public Class CSplashScreen

    Delegate Sub SetTextCallback(ByVal [text] As String)
    Delegate Sub PauseProgressBarCallback(ByVal pause As Boolean)

    Private Sub CSplashScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Version.Text = System.String.Format("Version {0}.{1} Beta", My.Application.Info.Version.Major, My.Application.Info.Version.Minor)
    End Sub

    Friend Sub SetStatusText(ByVal [text] As String)
        If StatusText.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf SetStatusText)
            Me.Invoke(d, New Object() {[text]})
        Else
            StatusText.Text = [text]
        End If
    End Sub

    Friend Sub PauseProgressBar(ByVal pause As Boolean)
        If ProgressBar1.InvokeRequired Then
            Dim p As New PauseProgressBarCallback(AddressOf PauseProgressBar)
            Me.Invoke(p, New Object() {pause})
        Else
            If pause Then
                ProgressBar1.MarqueeAnimationSpeed = Integer.MaxValue
            Else
                ProgressBar1.MarqueeAnimationSpeed = 40
            End If
        End If
    End Sub

    Delegate Sub RemoveTopLevelCallback()

    Friend Sub RemoveTopLevel()
        If ProgressBar1.InvokeRequired Then
            Dim d As New RemoveTopLevelCallback(AddressOf RemoveTopLevel)
            Me.Invoke(d)
        Else
            Me.Visible = False

        End If
    End Sub

End Class
