Public Class CEditor
  Public m_visGroupShown As Integer = 1   ' Is it shown or hidden?
  Public m_visgroups As New List(Of Integer)  ' List of Vis group IDs
  Public m_groupID As Integer

  Public m_connections As New List(Of CConnection)


  Public m_visGroupAutoShown As String 'vis_shown

  Public m_logicalPos As String

  Public m_comments As String  ' In new Hammer, there can be comments!  These fit into the original "values" system.
  ''' <summary>
  ''' Deep copy: vis group IDs are copied by value and each connection is cloned, so editing either
  ''' object's lists leaves the other untouched.
  ''' </summary>
  Public Function Clone() As CEditor
    Dim copy As New CEditor
    Dim vis As Integer
    Dim conn As CConnection
    copy.m_visGroupShown = Me.m_visGroupShown
    For Each vis In Me.m_visgroups
      copy.m_visgroups.Add(vis)
    Next
    copy.m_groupID = Me.m_groupID
    For Each conn In Me.m_connections
      copy.m_connections.Add(conn.Clone)
    Next
    copy.m_visGroupAutoShown = Me.m_visGroupAutoShown
    copy.m_logicalPos = Me.m_logicalPos
    copy.m_comments = Me.m_comments

    Return copy
  End Function
End Class
