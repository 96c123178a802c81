' TEMPORARY trace for playing Memory in the window (the DirectX stand-in draws nothing). Remove.
Partial Friend Class CMemory
    Private m_lastTrace As String = ""
    Private Sub TraceState()
        If Environment.GetEnvironmentVariable("MEMORY_TRACE") <> "1" Then Exit Sub
        Dim s As New System.Text.StringBuilder
        Dim origin As Point = g_BaseForm.PointToScreen(Point.Empty)
        s.Append("state=" & m_levelState.ToString & " timer=" & g_GUIManager(EControlName.Timer) & " found=" & m_found & "/" & m_numPairs & " total=" & m_totalChoices & " wrong=" & m_wrongChoices)
        s.Append(" first=" & (m_firstDoor IsNot Nothing) & " second=" & (m_secondDoor IsNot Nothing) & " client=" & origin.X & "," & origin.Y & " " & g_BaseForm.ClientSize.Width & "x" & g_BaseForm.ClientSize.Height)
        ' Whether the theme is among the sounds playing.
        Dim f = GetType(CSoundManager).GetField("m_staticSounds", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim theme As Boolean = False
        For Each snd As Object In CType(f.GetValue(g_SoundManager), Array)
            If snd IsNot Nothing AndAlso CInt(snd.GetType().GetField("m_index").GetValue(snd)) = m_themeMusicTrack Then theme = True
        Next
        s.Append(" theme=" & theme & vbLf)
        For Each index As Integer In g_ObjectManager.GetObjectsByType(GetType(CPropDoorRotating))
            Dim door As CPropDoorRotating = CType(g_ObjectManager.GetObject(index), CPropDoorRotating)
            Dim x, y As Integer
            ScreenCoordinates(door.m_Position + 0.5F * (door.m_bbMin + door.m_bbMax), x, y)
            Dim o As CInteractingObject = door.m_hiddenObject
            s.Append("  door code=" & o.m_typeCode & " " & door.DoorState.ToString & " screen=" & (x + origin.X) & "," & (y + origin.Y) & " obj=" & o.GetType().Name & " at " & CInt(o.m_Position.X) & "," & CInt(o.m_Position.Y) & "," & CInt(o.m_Position.Z) & " gone=" & o.m_BRemoveMe & vbLf)
        Next
        Dim line As String = s.ToString
        If line <> m_lastTrace Then
            m_lastTrace = line
            System.IO.File.AppendAllText("/tmp/memory_trace.log", g_elapsedTime.ToString("0.00") & " " & line)
        End If
    End Sub
End Class
