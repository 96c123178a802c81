<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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

    'NOTE: The following code is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ProgressBar_Loading = New System.Windows.Forms.ProgressBar
        Me.Label_Exit = New System.Windows.Forms.Label
        Me.Button_ExitYes = New System.Windows.Forms.Button
        Me.TrackBar_EffectsVolume = New System.Windows.Forms.TrackBar
        Me.Label_Volume = New System.Windows.Forms.Label
        Me.TrackBar_Music = New System.Windows.Forms.TrackBar
        Me.Label_Music = New System.Windows.Forms.Label
        Me.CheckBox_PeanutGallery = New System.Windows.Forms.CheckBox
        Me.Label_GameName = New System.Windows.Forms.Label
        Me.Label_Title = New System.Windows.Forms.Label
        Me.Label_GameDescription = New System.Windows.Forms.Label
        Me.Button_Instructions = New System.Windows.Forms.Button
        Me.Button_Next = New System.Windows.Forms.Button
        Me.Button_Previous = New System.Windows.Forms.Button
        Me.Button_Play = New System.Windows.Forms.Button
        Me.ListView_Levels = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader, System.Windows.Forms.ColumnHeader)
        Me.Button_ExitGame = New System.Windows.Forms.Button
        Me.Button_About = New System.Windows.Forms.Button
        Me.Button_Audio = New System.Windows.Forms.Button
        Me.Button_Lobby = New System.Windows.Forms.Button
        Me.Button_NewGame = New System.Windows.Forms.Button
        Me.PictureBox_screenshot = New System.Windows.Forms.PictureBox
        Me.Label_GameOptions = New System.Windows.Forms.Label
        Me.Panel_ConfirmationControls = New System.Windows.Forms.Panel
        CType(Me.TrackBar_EffectsVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TrackBar_Music, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_screenshot, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel_ConfirmationControls.SuspendLayout()
        Me.SuspendLayout()
        '
        'ProgressBar_Loading
        '
        Me.ProgressBar_Loading.BackColor = System.Drawing.Color.Black
        Me.ProgressBar_Loading.ForeColor = System.Drawing.Color.Green
        Me.ProgressBar_Loading.Location = New System.Drawing.Point(702, 660)
        Me.ProgressBar_Loading.Name = "ProgressBar_Loading"
        Me.ProgressBar_Loading.Size = New System.Drawing.Size(258, 15)
        Me.ProgressBar_Loading.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProgressBar_Loading.TabIndex = 1
        '
        'Label_Exit
        '
        Me.Label_Exit.AutoSize = True
        Me.Label_Exit.BackColor = System.Drawing.Color.Black
        Me.Label_Exit.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_Exit.ForeColor = System.Drawing.Color.Silver
        Me.Label_Exit.Location = New System.Drawing.Point(26, 36)
        Me.Label_Exit.Name = "Label_Exit"
        Me.Label_Exit.Size = New System.Drawing.Size(294, 24)
        Me.Label_Exit.TabIndex = 11
        Me.Label_Exit.Tag = "yes"
        Me.Label_Exit.Text = "Are you sure you want to exit?"
        Me.Label_Exit.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Button_ExitYes
        '
        Me.Button_ExitYes.BackColor = System.Drawing.Color.Silver
        Me.Button_ExitYes.BackgroundImage = Global.CratesandBarrels.My.Resources.Resources.button_barrel_dark
        Me.Button_ExitYes.FlatAppearance.BorderSize = 0
        Me.Button_ExitYes.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_ExitYes.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button_ExitYes.ForeColor = System.Drawing.Color.GreenYellow
        Me.Button_ExitYes.Location = New System.Drawing.Point(121, 77)
        Me.Button_ExitYes.Name = "Button_ExitYes"
        Me.Button_ExitYes.Size = New System.Drawing.Size(108, 26)
        Me.Button_ExitYes.TabIndex = 12
        Me.Button_ExitYes.Text = "Yes"
        Me.Button_ExitYes.UseVisualStyleBackColor = False
        '
        'TrackBar_EffectsVolume
        '
        Me.TrackBar_EffectsVolume.BackColor = System.Drawing.Color.Black
        Me.TrackBar_EffectsVolume.Location = New System.Drawing.Point(173, 232)
        Me.TrackBar_EffectsVolume.Name = "TrackBar_EffectsVolume"
        Me.TrackBar_EffectsVolume.Size = New System.Drawing.Size(367, 45)
        Me.TrackBar_EffectsVolume.TabIndex = 13
        Me.TrackBar_EffectsVolume.TickStyle = System.Windows.Forms.TickStyle.Both
        Me.TrackBar_EffectsVolume.Value = 10
        '
        'Label_Volume
        '
        Me.Label_Volume.AutoSize = True
        Me.Label_Volume.BackColor = System.Drawing.Color.Black
        Me.Label_Volume.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_Volume.ForeColor = System.Drawing.Color.Silver
        Me.Label_Volume.Location = New System.Drawing.Point(247, 205)
        Me.Label_Volume.Name = "Label_Volume"
        Me.Label_Volume.Size = New System.Drawing.Size(215, 24)
        Me.Label_Volume.TabIndex = 14
        Me.Label_Volume.Text = "Sound Effects Volume"
        '
        'TrackBar_Music
        '
        Me.TrackBar_Music.BackColor = System.Drawing.Color.Black
        Me.TrackBar_Music.Location = New System.Drawing.Point(173, 350)
        Me.TrackBar_Music.Maximum = 255
        Me.TrackBar_Music.Name = "TrackBar_Music"
        Me.TrackBar_Music.Size = New System.Drawing.Size(367, 45)
        Me.TrackBar_Music.TabIndex = 15
        Me.TrackBar_Music.TickFrequency = 25
        Me.TrackBar_Music.TickStyle = System.Windows.Forms.TickStyle.Both
        '
        'Label_Music
        '
        Me.Label_Music.AutoSize = True
        Me.Label_Music.BackColor = System.Drawing.Color.Black
        Me.Label_Music.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_Music.ForeColor = System.Drawing.Color.Silver
        Me.Label_Music.Location = New System.Drawing.Point(284, 323)
        Me.Label_Music.Name = "Label_Music"
        Me.Label_Music.Size = New System.Drawing.Size(139, 24)
        Me.Label_Music.TabIndex = 16
        Me.Label_Music.Text = "Music Volume"
        '
        'CheckBox_PeanutGallery
        '
        Me.CheckBox_PeanutGallery.AutoSize = True
        Me.CheckBox_PeanutGallery.BackColor = System.Drawing.Color.Black
        Me.CheckBox_PeanutGallery.Checked = True
        Me.CheckBox_PeanutGallery.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_PeanutGallery.Font = New System.Drawing.Font("Arial", 15.75!)
        Me.CheckBox_PeanutGallery.ForeColor = System.Drawing.Color.Silver
        Me.CheckBox_PeanutGallery.Location = New System.Drawing.Point(235, 423)
        Me.CheckBox_PeanutGallery.Name = "CheckBox_PeanutGallery"
        Me.CheckBox_PeanutGallery.Size = New System.Drawing.Size(237, 28)
        Me.CheckBox_PeanutGallery.TabIndex = 17
        Me.CheckBox_PeanutGallery.Text = "Enable Peanut Gallery"
        Me.CheckBox_PeanutGallery.UseVisualStyleBackColor = False
        '
        'Label_GameName
        '
        Me.Label_GameName.AutoSize = True
        Me.Label_GameName.BackColor = System.Drawing.Color.Black
        Me.Label_GameName.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_GameName.ForeColor = System.Drawing.Color.Silver
        Me.Label_GameName.Location = New System.Drawing.Point(151, 121)
        Me.Label_GameName.Name = "Label_GameName"
        Me.Label_GameName.Size = New System.Drawing.Size(167, 32)
        Me.Label_GameName.TabIndex = 20
        Me.Label_GameName.Text = "Game Name"
        '
        'Label_Title
        '
        Me.Label_Title.AutoSize = True
        Me.Label_Title.BackColor = System.Drawing.Color.Black
        Me.Label_Title.Font = New System.Drawing.Font("Verdana", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_Title.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.Label_Title.Location = New System.Drawing.Point(17, 21)
        Me.Label_Title.Name = "Label_Title"
        Me.Label_Title.Size = New System.Drawing.Size(523, 59)
        Me.Label_Title.TabIndex = 21
        Me.Label_Title.Text = "Crates and Barrels"
        '
        'Label_GameDescription
        '
        Me.Label_GameDescription.AutoSize = True
        Me.Label_GameDescription.BackColor = System.Drawing.Color.Black
        Me.Label_GameDescription.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_GameDescription.ForeColor = System.Drawing.Color.Silver
        Me.Label_GameDescription.Location = New System.Drawing.Point(150, 364)
        Me.Label_GameDescription.Name = "Label_GameDescription"
        Me.Label_GameDescription.Size = New System.Drawing.Size(116, 16)
        Me.Label_GameDescription.TabIndex = 23
        Me.Label_GameDescription.Text = "Game Description:"
        '
        'Button_Instructions
        '
        Me.Button_Instructions.BackColor = System.Drawing.Color.DarkGray
        Me.Button_Instructions.BackgroundImage = Global.CratesandBarrels.My.Resources.Resources.button_crate_dark
        Me.Button_Instructions.FlatAppearance.BorderColor = System.Drawing.Color.DarkSlateGray
        Me.Button_Instructions.FlatAppearance.BorderSize = 0
        Me.Button_Instructions.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Instructions.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button_Instructions.ForeColor = System.Drawing.Color.Goldenrod
        Me.Button_Instructions.Location = New System.Drawing.Point(12, 283)
        Me.Button_Instructions.Name = "Button_Instructions"
        Me.Button_Instructions.Size = New System.Drawing.Size(132, 52)
        Me.Button_Instructions.TabIndex = 22
        Me.Button_Instructions.Text = "Instructions"
        Me.Button_Instructions.UseVisualStyleBackColor = False
        '
        'Button_Next
        '
        Me.Button_Next.BackColor = System.Drawing.Color.Silver
        Me.Button_Next.BackgroundImage = Global.CratesandBarrels.My.Resources.Resources.button_barrel_dark
        Me.Button_Next.FlatAppearance.BorderSize = 0
        Me.Button_Next.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Next.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button_Next.ForeColor = System.Drawing.Color.GreenYellow
        Me.Button_Next.Location = New System.Drawing.Point(264, 547)
        Me.Button_Next.Name = "Button_Next"
        Me.Button_Next.Size = New System.Drawing.Size(108, 26)
        Me.Button_Next.TabIndex = 10
        Me.Button_Next.Text = "Next Game >>"
        Me.Button_Next.UseVisualStyleBackColor = False
        '
        'Button_Previous
        '
        Me.Button_Previous.BackColor = System.Drawing.Color.Silver
        Me.Button_Previous.BackgroundImage = Global.CratesandBarrels.My.Resources.Resources.button_barrel_dark
        Me.Button_Previous.FlatAppearance.BorderSize = 0
        Me.Button_Previous.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Previous.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button_Previous.ForeColor = System.Drawing.Color.GreenYellow
        Me.Button_Previous.Location = New System.Drawing.Point(150, 547)
        Me.Button_Previous.Name = "Button_Previous"
        Me.Button_Previous.Size = New System.Drawing.Size(108, 26)
        Me.Button_Previous.TabIndex = 10
        Me.Button_Previous.Text = "<< Prev. Game"
        Me.Button_Previous.UseVisualStyleBackColor = False
        '
        'Button_Play
        '
        Me.Button_Play.BackColor = System.Drawing.Color.Silver
        Me.Button_Play.BackgroundImage = Global.CratesandBarrels.My.Resources.Resources.gman_neutral
        Me.Button_Play.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Button_Play.FlatAppearance.BorderColor = System.Drawing.Color.Olive
        Me.Button_Play.FlatAppearance.BorderSize = 2
        Me.Button_Play.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Play.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button_Play.ForeColor = System.Drawing.Color.White
        Me.Button_Play.Location = New System.Drawing.Point(460, 547)
        Me.Button_Play.Name = "Button_Play"
        Me.Button_Play.Size = New System.Drawing.Size(100, 80)
        Me.Button_Play.TabIndex = 10
        Me.Button_Play.Text = "Start Game!"
        Me.Button_Play.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.Button_Play.UseVisualStyleBackColor = False
        '
        'ListView_Levels
        '
        Me.ListView_Levels.BackColor = System.Drawing.Color.White
        Me.ListView_Levels.BackgroundImage = Global.CratesandBarrels.My.Resources.Resources.plasterwall
        Me.ListView_Levels.BackgroundImageTiled = True
        Me.ListView_Levels.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ListView_Levels.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.ListView_Levels.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListView_Levels.ForeColor = System.Drawing.Color.Black
        Me.ListView_Levels.FullRowSelect = True
        Me.ListView_Levels.Location = New System.Drawing.Point(150, 423)
        Me.ListView_Levels.MultiSelect = False
        Me.ListView_Levels.Name = "ListView_Levels"
        Me.ListView_Levels.Size = New System.Drawing.Size(410, 118)
        Me.ListView_Levels.TabIndex = 9
        Me.ListView_Levels.UseCompatibleStateImageBehavior = False
        Me.ListView_Levels.View = System.Windows.Forms.View.List
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Choose a specific scenario to play:"
        Me.ColumnHeader1.Width = 397
        '
        'Button_ExitGame
        '
        Me.Button_ExitGame.BackColor = System.Drawing.Color.DarkGray
        Me.Button_ExitGame.BackgroundImage = Global.CratesandBarrels.My.Resources.Resources.button_crate_dark
        Me.Button_ExitGame.FlatAppearance.BorderColor = System.Drawing.Color.DarkSlateGray
        Me.Button_ExitGame.FlatAppearance.BorderSize = 0
        Me.Button_ExitGame.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Button_ExitGame.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Silver
        Me.Button_ExitGame.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_ExitGame.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button_ExitGame.ForeColor = System.Drawing.Color.Goldenrod
        Me.Button_ExitGame.Location = New System.Drawing.Point(12, 399)
        Me.Button_ExitGame.Name = "Button_ExitGame"
        Me.Button_ExitGame.Size = New System.Drawing.Size(132, 52)
        Me.Button_ExitGame.TabIndex = 8
        Me.Button_ExitGame.Text = "Exit Game"
        Me.Button_ExitGame.UseVisualStyleBackColor = False
        '
        'Button_About
        '
        Me.Button_About.BackColor = System.Drawing.Color.DarkGray
        Me.Button_About.BackgroundImage = Global.CratesandBarrels.My.Resources.Resources.button_crate_dark
        Me.Button_About.FlatAppearance.BorderColor = System.Drawing.Color.DarkSlateGray
        Me.Button_About.FlatAppearance.BorderSize = 0
        Me.Button_About.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_About.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button_About.ForeColor = System.Drawing.Color.Goldenrod
        Me.Button_About.Location = New System.Drawing.Point(12, 341)
        Me.Button_About.Name = "Button_About"
        Me.Button_About.Size = New System.Drawing.Size(132, 52)
        Me.Button_About.TabIndex = 7
        Me.Button_About.Text = "About..."
        Me.Button_About.UseVisualStyleBackColor = False
        '
        'Button_Audio
        '
        Me.Button_Audio.BackColor = System.Drawing.Color.DarkGray
        Me.Button_Audio.BackgroundImage = Global.CratesandBarrels.My.Resources.Resources.button_crate_dark
        Me.Button_Audio.FlatAppearance.BorderColor = System.Drawing.Color.DarkSlateGray
        Me.Button_Audio.FlatAppearance.BorderSize = 0
        Me.Button_Audio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Audio.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button_Audio.ForeColor = System.Drawing.Color.Goldenrod
        Me.Button_Audio.Location = New System.Drawing.Point(12, 225)
        Me.Button_Audio.Name = "Button_Audio"
        Me.Button_Audio.Size = New System.Drawing.Size(132, 52)
        Me.Button_Audio.TabIndex = 7
        Me.Button_Audio.Text = "Audio Options"
        Me.Button_Audio.UseVisualStyleBackColor = False
        '
        'Button_Lobby
        '
        Me.Button_Lobby.BackColor = System.Drawing.Color.DarkGray
        Me.Button_Lobby.BackgroundImage = Global.CratesandBarrels.My.Resources.Resources.button_crate_dark
        Me.Button_Lobby.FlatAppearance.BorderColor = System.Drawing.Color.DarkSlateGray
        Me.Button_Lobby.FlatAppearance.BorderSize = 0
        Me.Button_Lobby.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Lobby.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button_Lobby.ForeColor = System.Drawing.Color.Goldenrod
        Me.Button_Lobby.Location = New System.Drawing.Point(12, 109)
        Me.Button_Lobby.Name = "Button_Lobby"
        Me.Button_Lobby.Size = New System.Drawing.Size(132, 52)
        Me.Button_Lobby.TabIndex = 7
        Me.Button_Lobby.Text = "Return to" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Lobby"
        Me.Button_Lobby.UseVisualStyleBackColor = False
        '
        'Button_NewGame
        '
        Me.Button_NewGame.BackColor = System.Drawing.Color.DarkGray
        Me.Button_NewGame.BackgroundImage = Global.CratesandBarrels.My.Resources.Resources.button_crate_dark
        Me.Button_NewGame.FlatAppearance.BorderColor = System.Drawing.Color.DarkSlateGray
        Me.Button_NewGame.FlatAppearance.BorderSize = 0
        Me.Button_NewGame.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_NewGame.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button_NewGame.ForeColor = System.Drawing.Color.Goldenrod
        Me.Button_NewGame.Location = New System.Drawing.Point(12, 167)
        Me.Button_NewGame.Name = "Button_NewGame"
        Me.Button_NewGame.Size = New System.Drawing.Size(132, 52)
        Me.Button_NewGame.TabIndex = 7
        Me.Button_NewGame.Text = "Select Game"
        Me.Button_NewGame.UseVisualStyleBackColor = False
        '
        'PictureBox_screenshot
        '
        Me.PictureBox_screenshot.Location = New System.Drawing.Point(222, 166)
        Me.PictureBox_screenshot.Name = "PictureBox_screenshot"
        Me.PictureBox_screenshot.Size = New System.Drawing.Size(260, 195)
        Me.PictureBox_screenshot.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox_screenshot.TabIndex = 19
        Me.PictureBox_screenshot.TabStop = False
        '
        'Label_GameOptions
        '
        Me.Label_GameOptions.AutoSize = True
        Me.Label_GameOptions.BackColor = System.Drawing.Color.Black
        Me.Label_GameOptions.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_GameOptions.ForeColor = System.Drawing.Color.Silver
        Me.Label_GameOptions.Location = New System.Drawing.Point(150, 404)
        Me.Label_GameOptions.Name = "Label_GameOptions"
        Me.Label_GameOptions.Size = New System.Drawing.Size(168, 16)
        Me.Label_GameOptions.TabIndex = 24
        Me.Label_GameOptions.Text = "Game Options (select one):"
        '
        'Panel_ConfirmationControls
        '
        Me.Panel_ConfirmationControls.BackColor = System.Drawing.Color.Black
        Me.Panel_ConfirmationControls.Controls.Add(Me.Label_Exit)
        Me.Panel_ConfirmationControls.Controls.Add(Me.Button_ExitYes)
        Me.Panel_ConfirmationControls.Location = New System.Drawing.Point(173, 172)
        Me.Panel_ConfirmationControls.Name = "Panel_ConfirmationControls"
        Me.Panel_ConfirmationControls.Size = New System.Drawing.Size(469, 163)
        Me.Panel_ConfirmationControls.TabIndex = 25
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1014, 732)
        Me.Controls.Add(Me.Label_GameOptions)
        Me.Controls.Add(Me.Label_GameDescription)
        Me.Controls.Add(Me.Button_Instructions)
        Me.Controls.Add(Me.Label_Title)
        Me.Controls.Add(Me.Label_GameName)
        Me.Controls.Add(Me.CheckBox_PeanutGallery)
        Me.Controls.Add(Me.Label_Music)
        Me.Controls.Add(Me.TrackBar_Music)
        Me.Controls.Add(Me.Label_Volume)
        Me.Controls.Add(Me.TrackBar_EffectsVolume)
        Me.Controls.Add(Me.Button_Next)
        Me.Controls.Add(Me.Button_Previous)
        Me.Controls.Add(Me.Button_Play)
        Me.Controls.Add(Me.ListView_Levels)
        Me.Controls.Add(Me.Button_ExitGame)
        Me.Controls.Add(Me.Button_About)
        Me.Controls.Add(Me.Button_Audio)
        Me.Controls.Add(Me.Button_Lobby)
        Me.Controls.Add(Me.Button_NewGame)
        Me.Controls.Add(Me.ProgressBar_Loading)
        Me.Controls.Add(Me.PictureBox_screenshot)
        Me.Controls.Add(Me.Panel_ConfirmationControls)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(1024, 768)
        Me.Name = "MainForm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Crates and Barrels"
        CType(Me.TrackBar_EffectsVolume, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TrackBar_Music, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_screenshot, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel_ConfirmationControls.ResumeLayout(False)
        Me.Panel_ConfirmationControls.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBar_Loading As System.Windows.Forms.ProgressBar
    Friend WithEvents Button_NewGame As System.Windows.Forms.Button
    Friend WithEvents Button_ExitGame As System.Windows.Forms.Button
    Friend WithEvents ListView_Levels As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Button_Play As System.Windows.Forms.Button
    Friend WithEvents Label_Exit As System.Windows.Forms.Label
    Friend WithEvents Button_ExitYes As System.Windows.Forms.Button
    Friend WithEvents Button_Lobby As System.Windows.Forms.Button
    Friend WithEvents Button_Audio As System.Windows.Forms.Button
    Friend WithEvents Button_About As System.Windows.Forms.Button
    Friend WithEvents TrackBar_EffectsVolume As System.Windows.Forms.TrackBar
    Friend WithEvents Label_Volume As System.Windows.Forms.Label
    Friend WithEvents TrackBar_Music As System.Windows.Forms.TrackBar
    Friend WithEvents Label_Music As System.Windows.Forms.Label
    Friend WithEvents CheckBox_PeanutGallery As System.Windows.Forms.CheckBox
    Friend WithEvents PictureBox_screenshot As System.Windows.Forms.PictureBox
    Friend WithEvents Button_Previous As System.Windows.Forms.Button
    Friend WithEvents Button_Next As System.Windows.Forms.Button
    Friend WithEvents Label_GameName As System.Windows.Forms.Label
    Friend WithEvents Label_Title As System.Windows.Forms.Label
    Friend WithEvents Button_Instructions As System.Windows.Forms.Button
    Friend WithEvents Label_GameDescription As System.Windows.Forms.Label
    Friend WithEvents Label_GameOptions As System.Windows.Forms.Label
    Friend WithEvents Panel_ConfirmationControls As System.Windows.Forms.Panel

End Class
