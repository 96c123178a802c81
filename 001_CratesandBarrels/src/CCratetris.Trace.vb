' TEMPORARY trace for playing in the window (the DirectX stand-in draws nothing). Remove.
Partial Friend Class CCratetris
    Private m_lastTrace As String = ""
    Private Sub TraceState()
        If Environment.GetEnvironmentVariable("CRATETRIS_TRACE") <> "1" Then Exit Sub
        Dim s As New System.Text.StringBuilder
        s.Append("state=" & m_levelState.ToString & " score=" & m_targetScore & "/" & m_currentScore & " lines=" & m_completedLines & " ammo=" & g_GUIManager(EControlName.Ammo) & " tick=" & m_tickInterval & " cells=" & m_matrix.Count)
        If m_activeTetrad IsNot Nothing Then
            s.Append(" active=" & m_activeTetrad.Shape.ToString & ":")
            For Each p As Vector3 In m_activeTetrad.Positions
                s.Append("(" & p.Y & "," & p.Z & ")")
            Next
        Else
            s.Append(" active=none")
        End If
        If m_nextTetrad IsNot Nothing Then s.Append(" next=" & m_nextTetrad.Shape.ToString)
        Dim line As String = s.ToString
        If line <> m_lastTrace Then
            m_lastTrace = line
            Dim grid As New System.Text.StringBuilder
            For z As Integer = 570 To -570 Step -60
                Dim rowText As String = ""
                For y As Integer = -270 To 270 Step 60
                    Dim ch As String = "."
                    For Each c As CCell In m_matrix
                        If CInt(c.m_position.Y) = y AndAlso CInt(c.m_position.Z) = z Then ch = "#"
                    Next
                    If m_activeTetrad IsNot Nothing Then
                        For Each p As Vector3 In m_activeTetrad.Positions
                            If CInt(p.Y) = y AndAlso CInt(p.Z) = z Then ch = "@"
                        Next
                    End If
                    rowText &= ch
                Next
                grid.Append(rowText & vbLf)
            Next
            System.IO.File.AppendAllText("/tmp/cratetris_trace.log", g_elapsedTime.ToString("0.00") & " " & line & vbLf & grid.ToString)
        End If
    End Sub
End Class
