''' <summary>
''' Fires delayed entity inputs, with each delay measured from the g_elapsedTime at which the timer
''' was constructed. AddTask parses the delay string and drops any task whose delay does not parse.
''' Each Think passes every unfired task whose time has strictly passed to
''' g_ObjectManager.FireInputs and marks it fired. Once the fired count reaches the task count, the
''' timer flags itself for removal; otherwise it schedules the next Think 0.02 later. A timer with
''' no tasks flags itself on its first Think.
''' </summary>
Public Class CConnectionTimer : Inherits CBaseObject
    Private Class CEvent
        Public m_targetEntity As String
        Public m_targetInput As String
        Public m_parameter As String
        Public m_delay As Single
        Public m_fired As Boolean
    End Class

    Private m_createdTime As Single
    Private m_tasks As List(Of CEvent) = New List(Of CEvent)
    Private m_tasksFired As Integer

    Public Sub New()
        m_createdTime = g_elapsedTime
    End Sub

    Public Sub AddTask(ByVal entityName As String, ByVal targetInput As String, ByVal parameter As String, ByVal delay As String)
        Dim time As Single
        Dim anEvent As CEvent
        anEvent = New CEvent
        anEvent.m_targetEntity = entityName
        anEvent.m_targetInput = targetInput
        anEvent.m_parameter = parameter
        anEvent.m_fired = False

        If Single.TryParse(delay, time) = True Then
            anEvent.m_delay = time
            m_tasks.Add(anEvent)
        End If
    End Sub

    Public Overrides Sub Think()
        For Each anEvent As CEvent In m_tasks
            If g_elapsedTime > m_createdTime + anEvent.m_delay And anEvent.m_fired = False Then
                g_ObjectManager.FireInputs(anEvent.m_targetEntity, anEvent.m_targetInput, anEvent.m_parameter)
                m_tasksFired += 1
                anEvent.m_fired = True
            End If
        Next

        If m_tasksFired >= m_tasks.Count Then
            m_BRemoveMe = True
        Else
            SetNextThink(0.02)
        End If

    End Sub
End Class
