<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")> _
Partial Class CInstructions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OK_Button = New System.Windows.Forms.Button
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(466, 288)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Location = New System.Drawing.Point(3, 12)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.ReadOnly = True
        Me.RichTextBox1.Size = New System.Drawing.Size(530, 262)
        Me.RichTextBox1.TabIndex = 1
        Me.RichTextBox1.Text = "Memory: left-click a closed door to open it. Find every pair of matching objects before the clock runs out." & vbCrLf & vbCrLf & _
            "Snake: the arrow keys or W, A, S, D turn the snake." & vbCrLf & vbCrLf & _
            "Headcrab Invaders: the left and right arrows or A and D move the barnacle; F or the left mouse button shoots its tongue." & vbCrLf & vbCrLf & _
            "Pwn-the-Tool: left-click a villain, or press a number pad key 1 to 9 for its square, to drop the hammer. Keys 1 to 5 or the mouse wheel choose the hammer: watermelon, item crate, toilet, barrel, crate." & vbCrLf & vbCrLf & _
            "Cratetris: the left and right arrows or A and D move the piece; Up or W turns it; hold Down or S to drop it faster; Space drops it at once." & vbCrLf & vbCrLf & _
            "Breakout: move the mouse to move the paddle; the left mouse button fires the guns while that power-up lasts." & vbCrLf & vbCrLf & _
            "During play: Escape pauses and shows the menu, Escape again resumes; F12 saves a screenshot; ~ opens the console."
        '
        'CInstructions
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(545, 323)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.OK_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CInstructions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Instructions"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
End Class
