' Holds one game configuration: short and full name, content and data file lists, default point
' and brush entities, a save directory and a table of model matches. The constructor takes the
' short name from the file name, f_ReadConfigFile fills the fields from that file, and
' f_SaveConfiguration writes them back as name="value" lines. Lines inside a <models> block go
' into m_modelMatches, and other entries go into named fields. Both methods report failure by
' setting sError and returning False instead of throwing.
Option Strict On
Imports System.IO

Public Class CGame
  Public m_name As String 'shortname, fgd has this thing called Name too, maybe that should be preferred
  Public m_gameContentFiles As New List(Of String)
  Public m_gameDataFiles As New List(Of String)
  Public m_FileName As String

  Public m_modelMatches As New Dictionary(Of String, String)

  Public m_gameName As String 'full name
  Public m_defaultPE As String
  Public m_defaultBE As String
  Public Function Clone(ByVal file As String) As CGame
    ' m_name comes from the new file name, not from this object, while list entries and model
    ' matches are copied into the new object's own collections.
    Dim copy As New CGame(file)
    With copy
      .m_gameContentFiles.AddRange(Me.m_gameContentFiles)
      .m_gameDataFiles.AddRange(Me.m_gameDataFiles)
      For Each key In Me.m_modelMatches.Keys
        .m_modelMatches.Add(key, Me.m_modelMatches(key))
      Next
      .m_gameName = Me.m_gameName
      .m_defaultPE = Me.m_defaultPE
      .m_defaultBE = Me.m_defaultBE
      .m_saveDirectory = Me.m_saveDirectory
    End With
    Return copy
  End Function

  Public m_saveDirectory As String
  ''' <summary>
  ''' True while reading between &lt;models&gt; and &lt;/models&gt;; as a field, its value persists
  ''' from one f_ReadConfigFile call to the next.
  ''' </summary>
  Private m_modelmode As Boolean = False
  Public m_deleteMe As Boolean = False

  Public Sub New()

  End Sub

  Public Sub New(ByVal file As String)
    m_FileName = file
    Dim sname As String = New IO.FileInfo(file).Name
    ' Only names starting config_ set m_name, so config_mygame.cfg gives mygame and any other name
    ' leaves it Nothing; Replace removes every occurrence, not just the prefix and suffix.
    If sname.StartsWith("config_") Then
      m_name = sname.Replace("config_", "").Replace(".cfg", "")
    End If
  End Sub

  'Reads a game configuration file and store its contents in this object, returning True if successful.
  Public Function f_ReadConfigFile(ByRef sError As String) As Boolean
    Dim fr As System.IO.StreamReader = Nothing
    Dim sFileLine As String
    Dim nLineNumber As Integer

    sError = ""

    nLineNumber = 1
    Try
      ' A missing file becomes an ordinary error message through the Catch below.
      If Not IO.File.Exists(m_FileName) Then Throw New System.Exception("Unable to find:" & ControlChars.CrLf & m_FileName)

      fr = New System.IO.StreamReader(m_FileName)

      'Read each file line
      sFileLine = fr.ReadLine
      While Not sFileLine Is Nothing

        'Look at this line and determine if it has any data in it
        'we are interested in
        Select Case f_LineType(sFileLine)

          'Nothing to do with blank or comment lines
          Case EConfigLineType.Empty, EConfigLineType.Comment


          Case EConfigLineType.Entry
            Dim sParts() As String
            Dim sEntry As String
            Dim sData As String

            'Parse the name value pair in this line
            sParts = sFileLine.Split(New Char() {"="c})
            ' The split must give exactly two parts, so a value containing "=", such as a=b=c, is
            ' reported as an error.
            If sParts.Length <> 2 Then Throw New System.Exception("Error in configuration file at line number " & nLineNumber)

            'Assign field values
            sEntry = sParts(0).Trim
            ' Removes quote characters at both ends and then whitespace, so a="v" gives v.
            sData = sParts(1).Trim(New Char() {""""c}).Trim

            ' Inside a models block, keys keep their case and must be unique; outside it, keys are
            ' lower-cased and unknown keys are ignored, a repeated scalar key keeps its last
            ' value, and list keys skip duplicates.
            If m_modelmode Then
              If m_modelMatches.ContainsKey(sEntry) Then Throw New System.Exception("Duplicate entry in configuration file at line number " & nLineNumber)
              m_modelMatches.Add(sEntry, sData)
            Else
              'Save the data to the appropriate field
              sEntry = sEntry.ToLower
              Select Case sEntry
                Case "mapsavedirectory" : m_saveDirectory = sData
                Case "defaultpointentity" : m_defaultPE = sData
                Case "defaultbrushentity" : m_defaultBE = sData
                Case "gamecontentfile" : If Not m_gameContentFiles.Contains(sData) Then m_gameContentFiles.Add(sData)
                Case "gamedatafile" : If Not m_gameDataFiles.Contains(sData) Then m_gameDataFiles.Add(sData)
                Case "gamename" : m_gameName = sData
              End Select
            End If

          Case EConfigLineType.Tag
            ' Tags match case-insensitively but must be the whole line; any other tag is accepted
            ' and ignored.
            If (sFileLine.ToLower = "<models>") Then
              m_modelmode = True
            ElseIf (sFileLine.ToLower = "</models>") Then
              m_modelmode = False
            End If


          Case EConfigLineType.Unknown
            Throw New System.Exception("Error in configuration file at line number " & nLineNumber)

        End Select

        'Increment the line number
        nLineNumber += 1

        'Get the next line
        sFileLine = fr.ReadLine
      End While

    Catch ex As System.Exception
      ' Any exception ends the read, and its message becomes the error; fields read before it stay
      ' set.
      sError = ex.Message
    Finally
      If fr IsNot Nothing Then fr.Close()
    End Try


    'Return our result
    If sError = "" Then Return True Else Return False
  End Function

  Public Function f_SaveConfiguration(ByRef sError As String) As Boolean
    Dim fw As System.IO.StreamWriter = Nothing
    Dim nCount As Integer


    sError = ""
    Try

      ' False overwrites the file; gamename is always written, as gamename="" when unset, while
      ' empty defaults and save directory are left out.
      fw = New System.IO.StreamWriter(m_FileName, False)

      fw.WriteLine("gamename=" & """" & m_gameName & """")
      For nCount = 0 To m_gameContentFiles.Count - 1
        fw.WriteLine("gamecontentfile=" & """" & m_gameContentFiles(nCount) & """")
      Next
      For nCount = 0 To m_gameDataFiles.Count - 1
        fw.WriteLine("gamedatafile=" & """" & m_gameDataFiles(nCount) & """")
      Next
      If m_defaultBE <> "" Then fw.WriteLine("defaultbrushentity=" & """" & m_defaultBE & """")
      If m_defaultPE <> "" Then fw.WriteLine("defaultpointentity=" & """" & m_defaultPE & """")
      If m_saveDirectory <> "" Then fw.WriteLine("mapsavedirectory=" & """" & m_saveDirectory & """")


      'Save the modelmatch lines
      If m_modelMatches.Count > 0 Then
        ' The models block is written only when matches exist, with keys as stored, in dictionary
        ' enumeration order.
        fw.WriteLine("<models>")
        For Each key In m_modelMatches.Keys
          fw.WriteLine(key & "=""" & m_modelMatches(key) & """")
        Next
        fw.WriteLine("</models>")
      End If
      ' Closing here flushes before success is assumed, and the Finally call closes again, which
      ' StreamWriter allows.
      fw.Close()

    Catch ex As System.Exception
      sError = ex.Message
    Finally
      If fw IsNot Nothing Then fw.Close()
    End Try

    'Return our result
    If sError = "" Then Return True Else Return False
  End Function

  ''' <summary>
  ''' Checks run in order: empty, any // anywhere, =, then both &lt; and &gt;; so a line holding //
  ''' is a comment even with =, and a whitespace-only line is Unknown and raises an error.
  ''' </summary>
  Private Function f_LineType(ByVal sLine As String) As EConfigLineType
    If sLine.Length = 0 Then Return EConfigLineType.Empty
    If sLine.IndexOf("//") > -1 Then Return EConfigLineType.Comment
    If sLine.IndexOf("=") > -1 Then Return EConfigLineType.Entry
    If sLine.IndexOf("<") > -1 AndAlso sLine.IndexOf(">") > -1 Then Return EConfigLineType.Tag
    Return EConfigLineType.Unknown
  End Function

End Class
