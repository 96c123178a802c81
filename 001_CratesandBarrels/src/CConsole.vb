Imports MFCore

Public Class CConsole
    Friend m_normalTextColor As Color = Color.Black
    Friend m_warningTextColor As Color = Color.SaddleBrown
    Friend m_errorTextColor As Color = Color.Red
    Friend m_commandTextColor As Color = Color.Purple

    Private m_recentCommands As New List(Of String)
    ''' <summary>
    ''' Indexes m_recentCommands; a value equal to Count means past the newest entry, so the next Up
    ''' recalls the newest command.
    ''' </summary>
    Private m_recentCommandsPointer As Integer = 1
    Delegate Sub AddTextCallback(ByVal sText As String, ByVal color As Color)
    ''' <summary>
    ''' Callable from any thread: off the UI thread it re-invokes itself through Invoke, which waits
    ''' until the UI thread has appended the text.
    ''' </summary>
    Private Sub Add(ByVal sText As String, ByVal color As Color)
        If Me.RichTextBox1.InvokeRequired Then
            Dim d As New AddTextCallback(AddressOf Add)
            Me.Invoke(d, New Object() {sText, color})
        Else
            With Me.RichTextBox1
                ' The colour must be set before appending so the new line is drawn in it.
                .SelectionColor = color
                .AppendText(sText & vbNewLine)
                .ScrollToCaret()
            End With
        End If
    End Sub

    '=============================================================
    ' CConsole_Closing
    ' Description: Hide the window instead of closing it
    '=============================================================
    Private Sub CConsole_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'reset the history pointer
        m_recentCommandsPointer = m_recentCommands.Count

        'Hide the window instead of closing
        Me.Visible = False
        ' Cancelling keeps this instance and its history alive so the same form can be shown
        ' again.
        e.Cancel = True
    End Sub

    '=============================================================
    ' CConsole_KeyDown
    ' Description: Hide the console if "`" or Escape pressed
    '=============================================================
    Private Sub CConsole_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' With KeyPreview on, this form-level handler also sees keys typed in the command box;
        ' Oemtilde is the backtick key.
        Select Case e.KeyCode
            Case Keys.Oemtilde, Keys.Escape
                'reset the history pointer
                m_recentCommandsPointer = m_recentCommands.Count

                'Hide the window instead of closing
                Me.Visible = False
                ' Off Windows the keys would stay with the hidden console; give them back to the game.
                g_BaseForm.Focus()
        End Select

    End Sub

    '=============================================================
    ' CopyToClipboardToolStripMenuItem_Click
    ' Description: Copy selected text to clipboard
    '=============================================================
    Private Sub CopyToClipboardToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToClipboardToolStripMenuItem.Click
        ' Clipboard.SetText rejects an empty string; this item is only enabled when the selection
        ' is non-empty.
        Dim textToCopy As String = Me.RichTextBox1.SelectedText
        ' RichTextBox separates lines with LF only, while other Windows programs expect CRLF on
        ' paste.
        textToCopy = textToCopy.Replace(vbLf, vbCrLf)
        My.Computer.Clipboard.SetText(textToCopy)
    End Sub

    Private Sub ClearConsoleToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClearConsoleToolStripMenuItem.Click
        Me.RichTextBox1.Clear()
    End Sub

    Private Sub CopyAllToClipboardToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyAllToClipboardToolStripMenuItem.Click
        Dim textToCopy As String = Me.RichTextBox1.Text
        textToCopy = textToCopy.Replace(vbLf, vbCrLf)
        My.Computer.Clipboard.SetText(textToCopy)
    End Sub

    Private Sub RichTextBox1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RichTextBox1.MouseUp
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Me.CopyToClipboardToolStripMenuItem.Enabled = False
            ' Re-evaluated on every right-click since the selection may have changed.
            If Me.RichTextBox1.SelectedText <> "" Then
                Me.CopyToClipboardToolStripMenuItem.Enabled = True
            End If
            ContextMenuStrip1.Show(Me.RichTextBox1, New System.Drawing.Point(e.X, e.Y))
        End If
    End Sub

    Private WithEvents m_messageSub As New UTILITY
    ''' <summary>
    ''' Receives messages raised by m_messageSub. Mirrors AddMessage except that errors get an
    ''' upper-case "ERROR: " prefix; empty normal messages are dropped in both.
    ''' </summary>
    Private Sub OnUtilityConsoleMessage(ByVal message As String, ByVal classification As EConsoleMessageType) Handles m_messageSub.Event_ConsoleMessage
        Select Case classification
            Case EConsoleMessageType.Command
                Add("=>" & message, m_commandTextColor)
            Case EConsoleMessageType.Error
                Add("ERROR: " & message, m_errorTextColor)
            Case EConsoleMessageType.Normal
                If message <> "" Then
                    Add(message, m_normalTextColor)
                End If
            Case EConsoleMessageType.Warning
                Add("Warning: " & message, m_warningTextColor)
        End Select
    End Sub

    Friend Sub AddMessage(ByVal message As String, ByVal classification As EConsoleMessageType)
        Select Case classification
            Case EConsoleMessageType.Command
                Add("=>" & message, m_commandTextColor)
            Case EConsoleMessageType.Error
                Add("Error: " & message, m_errorTextColor)
            Case EConsoleMessageType.Normal
                If message <> "" Then
                    Add(message, m_normalTextColor)
                End If
            Case EConsoleMessageType.Warning
                Add("Warning: " & message, m_warningTextColor)
        End Select
    End Sub

    '=============================================================
    ' TextBox_Command_KeyDown
    ' Description: Parse command on enter, and provide command history access
    '              thru up/down arrows
    '=============================================================
    Private Sub TextBox_Command_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox_Command.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter, Keys.Return
                If TextBox_Command.Text <> "" Then
                    Dim enteredCommand As String = TextBox_Command.Text

                    ' Only a repeat of the newest entry is skipped; older duplicates are kept.
                    If m_recentCommands.Count = 0 OrElse enteredCommand <> m_recentCommands(m_recentCommands.Count - 1) Then


                        'before processing, update the command history
                        '  we ensure that the command was not the same as the last entered
                        m_recentCommands.Add(enteredCommand)
                    End If
                    'make the pointer the lowest command
                    m_recentCommandsPointer = m_recentCommands.Count
                    'display the command in the console
                    AddMessage(enteredCommand, EConsoleMessageType.Command)
                    TextBox_Command.Text = ""
                    'prevent key from propagating further (so calls aren't made to the console to add it)
                    e.Handled = True
                    'must be done last as a command may add text to the console
                    g_BaseForm.ProcessCommand(enteredCommand)
                End If


            Case Keys.Up
                'get higher command
                If m_recentCommands.Count <> 0 Then
                    m_recentCommandsPointer = m_recentCommandsPointer - 1

                    ' Up stops at the oldest entry rather than wrapping.
                    If m_recentCommandsPointer < 0 Then
                        m_recentCommandsPointer = 0
                    End If

                    If m_recentCommandsPointer >= 0 Then
                        TextBox_Command.Text = m_recentCommands(m_recentCommandsPointer)
                        ' Moves the caret to the end of the recalled command.
                        TextBox_Command.SelectionStart = m_recentCommands(m_recentCommandsPointer).Length + 1
                    End If
                    'prevent key from propagating further (so it doesn't change the insertion point)
                    e.Handled = True
                End If


            Case Keys.Down
                'get lower command
                If m_recentCommands.Count <> 0 Then
                    m_recentCommandsPointer = m_recentCommandsPointer + 1

                    ' Down stops at the newest entry and never returns to Count, so it cannot
                    ' bring back an empty line.
                    If m_recentCommandsPointer > m_recentCommands.Count - 1 Then
                        m_recentCommandsPointer = m_recentCommands.Count - 1
                    End If
                    If m_recentCommandsPointer <= m_recentCommands.Count - 1 Then
                        TextBox_Command.Text = m_recentCommands(m_recentCommandsPointer)
                        TextBox_Command.SelectionStart = m_recentCommands(m_recentCommandsPointer).Length + 1
                    End If
                    'prevent key from propagating further (so it doesn't change the insertion point)
                    e.Handled = True
                End If
        End Select
    End Sub

End Class
