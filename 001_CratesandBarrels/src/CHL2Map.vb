Imports MFCore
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

#Region "Visgroup reading"
    ''' <summary>
    ''' Reads lines until the closing brace of the current visgroup block. A nested visgroup
    ''' recurses with this group's ID as parent and advances the same reader and line count.
    ''' </summary>
    Private Shared Sub ReadVisGroup(ByRef SR As System.IO.StreamReader, ByRef iLineNumber As Integer, _
                                    ByRef map As CMap, ByVal parent As Integer)
        Dim bfound As Boolean
        Dim v As CGroup = Nothing
        Dim sKeyName As String = ""
        Dim sKeyValue As String = ""
        Dim szLine As String = ""
        Dim ltLineType As Elinetype

        szLine = SR.ReadLine
        iLineNumber = iLineNumber + 1
        While Not szLine Is Nothing
            ltLineType = LineType(szLine)
            Select Case ltLineType
                Case Elinetype.LineTypeCloseBrace
                    'check to see if we've parsed a complete visible visgroup
                    If Not v Is Nothing Then
                        bfound = True
                        ' A group whose ID is already in the list is dropped, so the first one
                        ' read wins.
                        For Each vCheck As CGroup In map.m_visGroups
                            If v.m_ID = vCheck.m_ID Then bfound = False
                        Next
                        If bfound Then
                            v.m_visible = True
                            map.m_visGroups.Add(v)
                        End If
                        ' A closing brace seen before any property does not end the loop; reading
                        ' continues.
                        Exit While
                    End If
                Case Elinetype.LineTypeFacet
                    'multiple unique facets will have the same name, so parse the facet as a property
                Case Elinetype.LineTypeProperty
                    If v Is Nothing Then
                        v = New CGroup
                        v.m_parent = parent
                    End If
                    ParseParameters(szLine, sKeyName, sKeyValue)
                    If sKeyName = "corrupt" Then Throw New Exception
                    Select Case sKeyName
                        Case "name"
                            v.m_name = sKeyValue
                        Case "visgroupid"
                            v.m_ID = sKeyValue
                        Case "color"
                            Dim color As String() = sKeyValue.Split
                            ' The color needs three space-separated numbers; fewer causes an index
                            ' error.
                            v.m_color = Drawing.Color.FromArgb(255, color(0), color(1), color(2))
                    End Select
                Case Elinetype.LineTypeName
                    szLine = szLine.Replace(vbTab, "")
                    szLine.Trim()
                    ' A child block is read as its own group only after this group has at least
                    ' one property. Otherwise its lines are parsed as part of this group.
                    If szLine = "visgroup" And Not v Is Nothing Then
                        ReadVisGroup(SR, iLineNumber, map, v.m_ID)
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
    Private Shared Sub ParseParameters(ByVal sRaw As String, ByRef sKeyName As String, ByRef sKeyValue As String)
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
