Imports MFCore
''' <summary>
''' Reads a .vmf map text file (the editor's text format) into a CMap.
''' </summary>
Public Class CHL2Map

#Region "Types"
    Private Enum Elinetype
        LineTypeEmpty
        LineTypeOpenBrace
        LineTypeCloseBrace
        LineTypeFacet
        LineTypeProperty
        LineTypeName
    End Enum
#End Region

#Region "Methods"

#Region "Map reading"
    ''' <summary>
    ''' Reads a .vmf text file into map: the world block becomes the worldspawn, each entity block
    ''' a brush entity when it holds solids and a point entity otherwise, keyed by its "id". The
    ''' visgroups are read too; other top-level blocks are passed over. Brush faces are not built
    ''' here. False, with the file name and line number in sError, when the file can't be read.
    ''' </summary>
    Public Shared Function ReadMap(ByVal fileName As String, ByRef map As CMap, ByRef sError As String) As Boolean
        Dim SR As System.IO.StreamReader = Nothing
        Dim iLineNumber As Integer = 0
        Dim szLine As String

        Try
            SR = New System.IO.StreamReader(fileName)
            szLine = SR.ReadLine
            iLineNumber = iLineNumber + 1
            While Not szLine Is Nothing
                If LineType(szLine) = Elinetype.LineTypeName Then
                    Select Case szLine.Replace(vbTab, "").Trim
                        Case "world"
                            map.m_WorldSpawn = ReadEntity(SR, iLineNumber, map)
                        Case "entity"
                            Dim entity As CMapEntity = ReadEntity(SR, iLineNumber, map)
                            If entity.BrushCount > 0 Then
                                map.AddBrushEntity(entity, False)
                            Else
                                map.AddPointEntity(entity, False)
                            End If
                        Case "visgroups"
                            ReadVisGroups(SR, iLineNumber, map)
                        Case Else
                            SkipBlock(SR, iLineNumber)
                    End Select
                End If
                szLine = SR.ReadLine
                iLineNumber = iLineNumber + 1
            End While
            map.RebuildBrushAlpha()
            map.RebuildPointAlpha()

        Catch ex As Exception
            sError = "Unable to read map " & fileName & " (line " & iLineNumber & "): " & ex.Message
            Return False
        Finally
            If Not SR Is Nothing Then SR.Close()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Reads the block after a "world" or "entity" line: its properties, solids, editor and
    ''' connections.
    ''' </summary>
    Private Shared Function ReadEntity(ByRef SR As System.IO.StreamReader, ByRef iLineNumber As Integer, ByRef map As CMap) As CMapEntity
        Dim entity As New CMapEntity(False)

        Dim sKeyName As String = ""
        Dim sKeyValue As String = ""
        Dim szLine As String = ReadBlockLine(SR, iLineNumber)
        While LineType(szLine) <> Elinetype.LineTypeCloseBrace
            Select Case LineType(szLine)
                Case Elinetype.LineTypeProperty
                    ParseKeyValue(szLine, sKeyName, sKeyValue)
                    If sKeyName = "id" Then
                        entity.TimeStamp = CInt(sKeyValue)
                    Else
                        entity.AddProperty(sKeyName, sKeyValue)
                    End If
                Case Elinetype.LineTypeName
                    Select Case szLine.Replace(vbTab, "").Trim
                        Case "solid"
                            entity.AddBrush(ReadSolid(SR, iLineNumber, map), True)
                        Case "editor"
                            entity.m_Color = ReadEditor(SR, iLineNumber, entity.m_editor)
                        Case "connections"
                            ReadConnections(SR, iLineNumber, entity.m_editor)
                        Case Else
                            SkipBlock(SR, iLineNumber)
                    End Select
            End Select
            szLine = ReadBlockLine(SR, iLineNumber)
        End While

        Return entity
    End Function

    ''' <summary>
    ''' Reads a solid block into a brush keyed by its "id", one facet per side.
    ''' </summary>
    Private Shared Function ReadSolid(ByRef SR As System.IO.StreamReader, ByRef iLineNumber As Integer, ByRef map As CMap) As CBrush
        Dim brush As New CBrush
        Dim sKeyName As String = ""
        Dim sKeyValue As String = ""
        Dim szLine As String = ReadBlockLine(SR, iLineNumber)
        While LineType(szLine) <> Elinetype.LineTypeCloseBrace
            Select Case LineType(szLine)
                Case Elinetype.LineTypeProperty
                    ParseKeyValue(szLine, sKeyName, sKeyValue)
                    If sKeyName = "id" Then brush.m_key = CInt(sKeyValue)
                Case Elinetype.LineTypeName
                    Select Case szLine.Replace(vbTab, "").Trim
                        Case "side"
                            brush.AddFacet(ReadSide(SR, iLineNumber, map))
                        Case "editor"
                            brush.m_Color = ReadEditor(SR, iLineNumber, brush.m_editor)
                        Case Else
                            SkipBlock(SR, iLineNumber)
                    End Select
            End Select
            szLine = ReadBlockLine(SR, iLineNumber)
        End While

        Return brush
    End Function

    ''' <summary>
    ''' Reads a side block: "plane" "(x y z) (x y z) (x y z)", "material", "uaxis" and "vaxis" as
    ''' "[x y z offset] scale", rotation, lightmap scale and smoothing groups. A dispinfo block is
    ''' passed over.
    ''' </summary>
    Private Shared Function ReadSide(ByRef SR As System.IO.StreamReader, ByRef iLineNumber As Integer, ByRef map As CMap) As CFacet
        Dim facet As New CFacet
        Dim sKeyName As String = ""
        Dim sKeyValue As String = ""
        Dim numbers() As Single
        Dim szLine As String = ReadBlockLine(SR, iLineNumber)
        While LineType(szLine) <> Elinetype.LineTypeCloseBrace
            Select Case LineType(szLine)
                Case Elinetype.LineTypeProperty
                    ParseKeyValue(szLine, sKeyName, sKeyValue)
                    Select Case sKeyName
                        Case "id"
                            facet.m_id = CInt(sKeyValue)
                        Case "plane"
                            numbers = ParseNumbers(sKeyValue)
                            For i As Integer = 0 To 2
                                facet.m_Points(i) = New Vector3(numbers(3 * i), numbers(3 * i + 1), numbers(3 * i + 2))
                            Next
                        Case "material"
                            facet.m_TextureName = sKeyValue
                            map.AddTextureName(sKeyValue)
                        Case "uaxis"
                            numbers = ParseNumbers(sKeyValue)
                            facet.m_UAxis = New CTextureUV(numbers(0), numbers(1), numbers(2), numbers(3))
                            facet.m_UScale = numbers(4)
                        Case "vaxis"
                            numbers = ParseNumbers(sKeyValue)
                            facet.m_VAxis = New CTextureUV(numbers(0), numbers(1), numbers(2), numbers(3))
                            facet.m_VScale = numbers(4)
                        Case "rotation"
                            facet.m_Rotation = ParseNumbers(sKeyValue)(0)
                        Case "lightmapscale"
                            facet.m_lightMapScale = CInt(sKeyValue)
                        Case "smoothing_groups"
                            facet.m_smoothingGroups = CInt(sKeyValue)
                    End Select
                Case Elinetype.LineTypeName
                    SkipBlock(SR, iLineNumber)
            End Select
            szLine = ReadBlockLine(SR, iLineNumber)
        End While

        Return facet
    End Function

    ''' <summary>
    ''' Reads an editor block into editor and returns its "color" ("r g b"; black when absent).
    ''' "visgroupid" may come more than once.
    ''' </summary>
    Private Shared Function ReadEditor(ByRef SR As System.IO.StreamReader, ByRef iLineNumber As Integer, ByVal editor As CEditor) As Drawing.Color
        Dim color As Drawing.Color = Drawing.Color.Black
        Dim sKeyName As String = ""
        Dim sKeyValue As String = ""
        Dim szLine As String = ReadBlockLine(SR, iLineNumber)
        While LineType(szLine) <> Elinetype.LineTypeCloseBrace
            Select Case LineType(szLine)
                Case Elinetype.LineTypeProperty
                    ParseKeyValue(szLine, sKeyName, sKeyValue)
                    Select Case sKeyName
                        Case "color"
                            Dim rgb() As Single = ParseNumbers(sKeyValue)
                            color = Drawing.Color.FromArgb(255, CInt(rgb(0)), CInt(rgb(1)), CInt(rgb(2)))
                        Case "visgroupid"
                            editor.m_visgroups.Add(CInt(sKeyValue))
                        Case "groupid"
                            editor.m_groupID = CInt(sKeyValue)
                        Case "visgroupshown"
                            editor.m_visGroupShown = CInt(sKeyValue)
                        Case "visgroupautoshown"
                            editor.m_visGroupAutoShown = sKeyValue
                        Case "logicalpos"
                            editor.m_logicalPos = sKeyValue
                        Case "comments"
                            editor.m_comments = sKeyValue
                    End Select
                Case Elinetype.LineTypeName
                    SkipBlock(SR, iLineNumber)
            End Select
            szLine = ReadBlockLine(SR, iLineNumber)
        End While

        Return color
    End Function

    ''' <summary>
    ''' Each line of a connections block is "Output" "target,input,parameter,delay,times"; the
    ''' fields are split by commas or, in newer files, by the escape character. Times 1 means the
    ''' output fires only once (-1 is without limit).
    ''' </summary>
    Private Shared Sub ReadConnections(ByRef SR As System.IO.StreamReader, ByRef iLineNumber As Integer, ByVal editor As CEditor)
        Dim sKeyName As String = ""
        Dim sKeyValue As String = ""
        Dim szLine As String = ReadBlockLine(SR, iLineNumber)
        While LineType(szLine) <> Elinetype.LineTypeCloseBrace
            If LineType(szLine) = Elinetype.LineTypeProperty Then
                ParseKeyValue(szLine, sKeyName, sKeyValue)
                Dim fields() As String = sKeyValue.Split(New Char() {","c, Chr(27)})
                Dim connection As New CConnection
                connection.m_myOutput = sKeyName
                connection.m_targetEntity = fields(0)
                connection.m_targetInput = fields(1)
                connection.m_parameter = fields(2)
                connection.m_delay = fields(3)
                connection.m_onlyOnce = (fields(4) = "1")
                editor.m_connections.Add(connection)
            End If
            szLine = ReadBlockLine(SR, iLineNumber)
        End While
    End Sub

    ''' <summary>
    ''' Reads the block after a "visgroups" line, one ReadVisGroup per top-level visgroup.
    ''' </summary>
    Private Shared Sub ReadVisGroups(ByRef SR As System.IO.StreamReader, ByRef iLineNumber As Integer, ByRef map As CMap)
        Dim szLine As String = ReadBlockLine(SR, iLineNumber)
        While LineType(szLine) <> Elinetype.LineTypeCloseBrace
            If LineType(szLine) = Elinetype.LineTypeName Then
                ReadVisGroup(SR, iLineNumber, map, 0)
            End If
            szLine = ReadBlockLine(SR, iLineNumber)
        End While
    End Sub

    ''' <summary>
    ''' Passes over the block after a name line, nested blocks included.
    ''' </summary>
    Private Shared Sub SkipBlock(ByRef SR As System.IO.StreamReader, ByRef iLineNumber As Integer)
        Dim depth As Integer = 0
        Dim szLine As String
        Do
            szLine = SR.ReadLine
            iLineNumber = iLineNumber + 1
            If szLine Is Nothing Then Throw New Exception("Unexpected end of file")
            Select Case LineType(szLine)
                Case Elinetype.LineTypeOpenBrace
                    depth = depth + 1
                Case Elinetype.LineTypeCloseBrace
                    depth = depth - 1
            End Select
        Loop Until depth = 0
    End Sub

    ''' <summary>
    ''' Next line inside a block: the block's own opening brace and empty lines are passed over.
    ''' A file that ends inside a block throws.
    ''' </summary>
    Private Shared Function ReadBlockLine(ByRef SR As System.IO.StreamReader, ByRef iLineNumber As Integer) As String
        Dim szLine As String
        Do
            szLine = SR.ReadLine
            iLineNumber = iLineNumber + 1
            If szLine Is Nothing Then Throw New Exception("Unexpected end of file")
        Loop While LineType(szLine) = Elinetype.LineTypeOpenBrace OrElse LineType(szLine) = Elinetype.LineTypeEmpty
        Return szLine
    End Function

    ''' <summary>
    ''' The numbers in a value such as "(0 0 64) (64 0 64) (64 0 0)" or "[1 0 0 0] 0.25", in
    ''' order; brackets and parentheses are ignored.
    ''' </summary>
    Private Shared Function ParseNumbers(ByVal sValue As String) As Single()
        Dim parts() As String = sValue.Split(New Char() {" "c, "("c, ")"c, "["c, "]"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim numbers(parts.Length - 1) As Single
        For i As Integer = 0 To parts.Length - 1
            numbers(i) = Single.Parse(parts(i), Globalization.CultureInfo.InvariantCulture)
        Next
        Return numbers
    End Function
#End Region

#Region "Visgroup reading"
    ''' <summary>
    ''' Reads lines until the closing brace of the current visgroup block. A nested visgroup
    ''' recurses with this group's ID as parent and advances the same reader and line count.
    ''' </summary>
    Private Shared Sub ReadVisGroup(ByRef SR As System.IO.StreamReader, ByRef iLineNumber As Integer, _
                                    ByRef map As CMap, ByVal parent As Integer)
        Dim isNewGroup As Boolean
        Dim visGroup As CGroup = Nothing
        Dim sKeyName As String = ""
        Dim sKeyValue As String = ""
        Dim szLine As String = ""

        szLine = SR.ReadLine
        iLineNumber = iLineNumber + 1
        While Not szLine Is Nothing
            Select Case LineType(szLine)
                Case Elinetype.LineTypeCloseBrace
                    'check to see if we've parsed a complete visible visgroup
                    If Not visGroup Is Nothing Then
                        isNewGroup = True
                        ' A group whose ID is already in the list is dropped, so the first one
                        ' read wins.
                        For Each vCheck As CGroup In map.m_visGroups
                            If visGroup.m_ID = vCheck.m_ID Then isNewGroup = False
                        Next
                        If isNewGroup Then
                            visGroup.m_visible = True
                            map.m_visGroups.Add(visGroup)
                        End If
                        ' A closing brace seen before any property does not end the loop; reading
                        ' continues.
                        Exit While
                    End If
                Case Elinetype.LineTypeFacet
                    'multiple unique facets will have the same name, so parse the facet as a property
                Case Elinetype.LineTypeProperty
                    If visGroup Is Nothing Then
                        visGroup = New CGroup
                        visGroup.m_parent = parent
                    End If
                    ParseKeyValue(szLine, sKeyName, sKeyValue)
                    If sKeyName = "corrupt" Then Throw New Exception
                    Select Case sKeyName
                        Case "name"
                            visGroup.m_name = sKeyValue
                        Case "visgroupid"
                            visGroup.m_ID = sKeyValue
                        Case "color"
                            Dim color As String() = sKeyValue.Split
                            ' The color needs three space-separated numbers; fewer causes an index
                            ' error.
                            visGroup.m_color = Drawing.Color.FromArgb(255, color(0), color(1), color(2))
                    End Select
                Case Elinetype.LineTypeName
                    szLine = szLine.Replace(vbTab, "")
                    szLine = szLine.Trim()
                    ' A child block is read as its own group only after this group has at least
                    ' one property. Otherwise its lines are parsed as part of this group.
                    If szLine = "visgroup" And Not visGroup Is Nothing Then
                        ReadVisGroup(SR, iLineNumber, map, visGroup.m_ID)
                    End If
            End Select
            szLine = SR.ReadLine
            iLineNumber = iLineNumber + 1
        End While

    End Sub
#End Region

    ''' <summary>
    ''' Expects a line like "name" "Walls": key name, value Walls. The key is the text between the
    ''' first two quotes. The value starts four characters after the key's first character and stops
    ''' before the line's last character.
    ''' </summary>
    Private Shared Sub ParseKeyValue(ByVal sRaw As String, ByRef sKeyName As String, ByRef sKeyValue As String)
        Dim i, j As Integer
        Dim index As Integer = 0
        Dim iQuotes As Integer = 0
        sRaw = sRaw.Replace(vbTab, "")
        j = sRaw.Length - 1
        Do
            If sRaw.Chars(i) = """"c Then iQuotes = iQuotes + 1
            i = i + 1
        Loop Until (i = j) Or (iQuotes = 2)
        If iQuotes = 2 Then
            i = i - 2
            sKeyName = sRaw.Substring(1, i) 'i should be pointing to the end quote
        Else
            sKeyName = "Corrupt"
        End If
        i = i + 4 'ignore the end quotes and quote space and start quotes
        sKeyValue = sRaw.Substring(i, j - i)
    End Sub


    Private Shared Function LineType(ByVal line As String) As Elinetype

        ' Tabs are removed but spaces are not, so a brace with leading spaces counts as a name
        ' line.
        line = line.Replace(vbTab, "")
        If (line.Length = 0) Then
            Return Elinetype.LineTypeEmpty
        ElseIf line.Equals("{") Then
            Return Elinetype.LineTypeOpenBrace
        ElseIf line.Equals("}") Then
            Return Elinetype.LineTypeCloseBrace
        ElseIf line.StartsWith("""") Then
            Return Elinetype.LineTypeProperty
        Else 'line is the name of a class
            Return Elinetype.LineTypeName
        End If
    End Function
#End Region

End Class
