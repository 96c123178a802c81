' Stands in for the host game's media: the list of models, materials and sounds the placeholder
' archives hold, gathered from the program's config file, the names its code uses and its level
' files.
Imports System.Text.RegularExpressions

Public Class CMediaList

    ''' <summary>
    ''' One box of a placeholder model, from m_min to m_max, with its own material: a texture of
    ''' that name in the model's folder, painted a flat colour.
    ''' </summary>
    Public Class CBoxPart
        Public m_min() As Single
        Public m_max() As Single
        Public m_textureName As String
        Public m_color As Color
    End Class

    ''' <summary>
    ''' A placeholder model: one box per material (mostly one box centred on the origin).
    ''' </summary>
    Public Class CBoxModel
        Public m_path As String
        Public m_parts As New List(Of CBoxPart)
    End Class

    Public ReadOnly Models As New SortedDictionary(Of String, CBoxModel)
    Public ReadOnly Sounds As New SortedSet(Of String)
    ''' <summary>
    ''' The levels' face materials, by their path under materials/.
    ''' </summary>
    Public ReadOnly Materials As New SortedSet(Of String)

    ' Sizes follow the games' constants: a crate is drawn at 1.5 scale into Cratetris's 60-unit
    ' cells, a watermelon at 2 scale onto Snake's 25-unit grid; people fit Whack-a-Mole's
    ' 128-unit holes.
    Private Shared ReadOnly m_knownSizes As New Dictionary(Of String, CBoxModel)(StringComparer.OrdinalIgnoreCase) From {
        {"models/props_junk/wood_crate001a.mdl", Box(40, 40, 40, 150, 110, 60)},
        {"models/props_junk/wood_crate001a_damaged.mdl", Box(40, 40, 40, 130, 95, 50)},
        {"models/props_junk/wood_crate001a_damagedmax.mdl", Box(40, 40, 40, 110, 80, 40)},
        {"models/props_junk/wood_crate002a.mdl", Box(80, 40, 40, 150, 110, 60)},
        {"models/items/item_item_crate.mdl", Box(28, 28, 28, 170, 130, 70)},
        {"models/props_c17/oildrum001.mdl", BoxOnBase(28, 28, 46, 90, 90, 90)},
        {"models/props_c17/oildrum001_explosive.mdl", BoxOnBase(28, 28, 46, 180, 50, 20)},
        {"models/props_borealis/bluebarrel001.mdl", BoxOnBase(28, 28, 46, 40, 70, 160)},
        {"models/props_junk/propane_tank001a.mdl", Box(14, 14, 40, 200, 190, 60)},
        {"models/props_c17/furnituretoilet001a.mdl", Box(20, 28, 32, 230, 230, 225)},
        {"models/props_junk/watermelon01.mdl", Box(12, 12, 12, 40, 140, 40)},
        {"models/props_combine/breenbust.mdl", Box(16, 20, 24, 200, 200, 200)},
        {"models/headcrabclassic.mdl", Box(24, 24, 12, 190, 160, 110)},
        {"models/headcrab.mdl", Box(24, 24, 12, 170, 120, 90)},
        {"models/headcrabblack.mdl", Box(24, 24, 12, 40, 40, 40)},
        {"models/roller.mdl", Box(24, 24, 24, 120, 130, 140)},
        {"models/roller_spikes.mdl", Box(32, 32, 32, 120, 130, 140)},
        {"models/items/healthkit.mdl", Box(16, 10, 6, 240, 240, 240)},
        {"models/gibs/hgibs.mdl", Box(8, 10, 10, 220, 210, 190)},
        {"models/gibs/hgibs_rib.mdl", Box(3, 10, 4, 220, 210, 190)},
        {"models/gibs/hgibs_scapula.mdl", Box(6, 8, 2, 220, 210, 190)},
        {"models/gibs/hgibs_spine.mdl", Box(3, 3, 12, 220, 210, 190)},
        {"models/props_lab/cleaver.mdl", Box(2, 6, 16, 180, 180, 190)},
        {"models/humans/group01/female_01.mdl", Box(32, 32, 72, 70, 100, 150)},
        {"models/humans/group01/male_01.mdl", Box(32, 32, 72, 70, 100, 150)},
        {"models/humans/group02/female_01.mdl", Box(32, 32, 72, 90, 110, 80)},
        {"models/humans/group02/male_04.mdl", Box(32, 32, 72, 90, 110, 80)},
        {"models/police.mdl", Box(32, 32, 72, 50, 60, 70)},
        {"models/alyx.mdl", Box(32, 32, 72, 110, 80, 60)},
        {"models/breen.mdl", Box(32, 32, 72, 60, 60, 80)},
        {"models/eli.mdl", Box(32, 32, 72, 120, 100, 80)},
        {"models/gman.mdl", Box(32, 32, 72, 40, 40, 60)},
        {"models/kleiner.mdl", Box(32, 32, 72, 230, 230, 230)},
        {"models/monk.mdl", Box(32, 32, 72, 60, 40, 30)},
        {"models/zombie/classic.mdl", Box(32, 32, 72, 120, 60, 50)},
        {"models/stalker.mdl", Box(32, 32, 72, 170, 150, 140)},
        {"models/combine_soldier.mdl", Box(32, 32, 72, 70, 80, 90)},
        {"models/combine_super_soldier.mdl", Box(32, 32, 72, 200, 200, 200)},
        {"models/props_c17/door01_left.mdl", Box(48, 4, 96, 120, 90, 60)},
        {"models/weapons/w_shotgun.mdl", Box(40, 4, 8, 60, 60, 60)},
        {"models/barnacle.mdl", Barnacle()}
    }

    ' Break-apart pieces, by the start of their names.
    Private Shared ReadOnly m_chunkSizes As New Dictionary(Of String, CBoxModel)(StringComparer.OrdinalIgnoreCase) From {
        {"models/props_junk/wood_crate001a_chunk", Box(16, 16, 6, 150, 110, 60)},
        {"models/items/item_item_crate_chunk", Box(12, 12, 4, 170, 130, 70)},
        {"models/props_c17/oildrumchunk", Box(14, 14, 12, 90, 90, 90)},
        {"models/props_junk/propane_tank001a_chunk", Box(6, 6, 8, 200, 190, 60)},
        {"models/props_c17/furnituretoiletchunk", Box(10, 10, 8, 230, 230, 225)},
        {"models/props_junk/watermelon01_chunk", Box(6, 6, 4, 40, 140, 40)},
        {"models/props_combine/breenbust_chunk", Box(8, 8, 8, 200, 200, 200)}
    }

    ''' <summary>
    ''' A one-box model of the given full extents centred on the origin; its texture is named
    ''' after the model (a part's texture name of Nothing).
    ''' </summary>
    Private Shared Function Box(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As CBoxModel
        Dim spec As New CBoxModel
        spec.m_parts.Add(Part(-x / 2, -y / 2, -z / 2, x / 2, y / 2, z / 2, Nothing, Color.FromArgb(r, g, b)))
        Return spec
    End Function

    ''' <summary>
    ''' A one-box model standing on its origin, as barrels do: Breakout's paddle lies along its
    ''' barrel and counts its length from the origin.
    ''' </summary>
    Private Shared Function BoxOnBase(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As CBoxModel
        Dim spec As New CBoxModel
        spec.m_parts.Add(Part(-x / 2, -y / 2, 0, x / 2, y / 2, z, Nothing, Color.FromArgb(r, g, b)))
        Return spec
    End Function

    Private Shared Function Part(ByVal x0 As Single, ByVal y0 As Single, ByVal z0 As Single, ByVal x1 As Single, ByVal y1 As Single, ByVal z1 As Single, ByVal textureName As String, ByVal color As Color) As CBoxPart
        Dim p As New CBoxPart
        p.m_min = New Single() {x0, y0, z0}
        p.m_max = New Single() {x1, y1, z1}
        p.m_textureName = textureName
        p.m_color = color
        Return p
    End Function

    ''' <summary>
    ''' Headcrab Invaders draws the barnacle's material 0 as its tongue (stretched down from the
    ''' body to its 167-unit length) and material 2 as its body, 64 units across.
    ''' </summary>
    Private Shared Function Barnacle() As CBoxModel
        Dim spec As New CBoxModel
        spec.m_parts.Add(Part(-2, -2, -167, 2, 2, 0, "barnacle_tongue", Color.FromArgb(200, 90, 90)))
        spec.m_parts.Add(Part(-8, -8, -20, 8, 8, -16, "barnacle_teeth", Color.FromArgb(230, 220, 200)))
        spec.m_parts.Add(Part(-32, -32, -16, 32, 32, 16, "barnacle", Color.FromArgb(150, 110, 100)))
        Return spec
    End Function

    ''' <summary>
    ''' Every model of the size table, which holds the config file's main models and those the
    ''' code names directly (the gibs, the citizens, the cleaver, the moles), and the two theme
    ''' tunes the code plays by path.
    ''' </summary>
    Public Sub AddCodeNames()
        For Each name As String In m_knownSizes.Keys
            AddModel(name)
        Next
        AddSound("music/memory_theme.wav")
        AddSound("music/snake_theme.wav")
    End Sub

    ''' <summary>
    ''' Reads the program's config file with the rules CConfig uses: a line holding "//" is a
    ''' comment, a line with "=" is name=value, and a line in angle brackets is a heading. Model
    ''' paths come from the models section; sound paths (the part before any comma) from the
    ''' sounds and dialogue sections.
    ''' </summary>
    Public Sub ReadConfig(ByVal fileName As String)
        Dim section As String = ""
        For Each line As String In File.ReadAllLines(fileName)
            If line.Length = 0 OrElse line.Contains("//") Then Continue For
            If line.Contains("=") Then
                Dim parts() As String = line.Split("="c)
                If parts.Length <> 2 Then Continue For
                Dim value As String = parts(1).Replace("""", "").Split(","c)(0).Trim()
                If value = "" Then Continue For
                Select Case section
                    Case "<models>"
                        AddModel(value)
                    Case "<sounds>", "<dialogue>"
                        AddSound(value)
                End Select
            ElseIf line.Contains("<") AndAlso line.Contains(">") Then
                section = line.Trim().ToLower()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds every value in the level files (*.vmf) that names a model (.mdl) or a sound (.wav),
    ''' such as a prop's "model" or a door's "noise1", and every face's "material".
    ''' </summary>
    Public Sub ScanLevels(ByVal folder As String)
        If Not Directory.Exists(folder) Then Exit Sub
        Dim keyValue As New Regex("^\s*""([^""]*)""\s+""([^""]*)""")
        For Each fileName As String In Directory.GetFiles(folder, "*.vmf")
            For Each line As String In File.ReadAllLines(fileName)
                Dim m As Match = keyValue.Match(line)
                If Not m.Success Then Continue For
                Dim value As String = m.Groups(2).Value.Trim()
                If m.Groups(1).Value = "material" Then
                    Materials.Add(value.Replace("\", "/").ToLower())
                ElseIf value.EndsWith(".mdl", StringComparison.OrdinalIgnoreCase) Then
                    AddModel(value)
                ElseIf value.EndsWith(".wav", StringComparison.OrdinalIgnoreCase) Then
                    AddSound(value)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Paths are kept in lower case with forward slashes; a sound path is relative to sound/.
    ''' </summary>
    Public Sub AddModel(ByVal modelPath As String)
        Dim p As String = modelPath.Replace("\", "/").TrimStart("/"c).ToLower()
        If Not p.StartsWith("models/") Then p = "models/" & p
        If Models.ContainsKey(p) Then Exit Sub

        Dim spec As CBoxModel = Nothing
        If Not m_knownSizes.TryGetValue(p, spec) Then
            For Each kvp As KeyValuePair(Of String, CBoxModel) In m_chunkSizes
                If p.StartsWith(kvp.Key) Then spec = kvp.Value : Exit For
            Next
        End If

        ' Other names get a 32-unit grey box.
        If spec Is Nothing Then spec = Box(32, 32, 32, 128, 128, 128)
        Dim model As New CBoxModel
        model.m_path = p
        For Each template As CBoxPart In spec.m_parts
            Dim textureName As String = If(template.m_textureName, Path.GetFileNameWithoutExtension(p))
            model.m_parts.Add(Part(template.m_min(0), template.m_min(1), template.m_min(2), template.m_max(0), template.m_max(1), template.m_max(2), textureName, template.m_color))
        Next
        Models.Add(p, model)
    End Sub

    Public Sub AddSound(ByVal soundPath As String)
        Dim p As String = soundPath.Replace("\", "/").TrimStart("/"c).ToLower()
        If p.StartsWith("sound/") Then p = p.Substring(6)
        Sounds.Add(p)
    End Sub

End Class
