' Base for game objects: it holds health capped at a maximum, schedules thinking against the
' global elapsed time, and keeps string properties and output connections loaded from a map
' entity. LoadPropertiesFromMapEntity copies properties and connections and then calls
' ProcessProperties, which subclasses can override. FireOutput turns connections that match an
' output name into delayed tasks on one timer object, which is added to g_ObjectManager.
' ProcessInput reacts to a "Kill" input by flagging the object for removal.
Imports MFCore
Imports Microsoft.DirectX


Public MustInherit Class CBaseObject
    Private m_health As Integer = 100
    Public m_nextThinkTime As Single = 0
    Public m_BRemoveMe As Boolean = False ' if true will be deleted
    Public m_Name As String
    Public m_className As String
    Public m_Position As Vector3 'world space position
    Public m_removeOnRestart As Boolean


    'properties can be set via entity tool
    Protected m_maxHealth As Integer = 1000
    Protected m_thinkStep As Single
    Protected m_Properties As New Dictionary(Of String, String)
    Protected m_connections As New List(Of MFCore.CConnection)


    Public Overridable Sub OnFrameUpdate()
    End Sub
    Public Property Health() As Integer
        Get
            Return m_health
        End Get
        Set(ByVal Value As Integer)
            ' Values outside 0..m_maxHealth are ignored, not clamped, so setting 1200 with the
            ' default maximum of 1000 leaves health unchanged.
            If (Value >= 0 And Value <= m_maxHealth) Then
                m_health = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Clamps into 0..m_maxHealth: from 100, adding 2000 gives 1000 and adding -150 gives 0.
    ''' </summary>
    Public Overridable Sub IncrementHealth(ByVal value As Integer)
        m_health += value
        If (m_health < 0) Then
            m_health = 0
        End If
        If (m_health > m_maxHealth) Then
            m_health = m_maxHealth
        End If
    End Sub

    Public Sub SetNextThink(ByVal seconds As Single)
        m_thinkStep = seconds
        ' Stores an absolute time: with g_elapsedTime at 10.0 and seconds 0.5, the next think is
        ' at 10.5.
        m_nextThinkTime = g_elapsedTime + seconds
    End Sub
    Public Overridable Sub Think()

    End Sub

    Friend Function ContainsProperty(ByVal name As String) As Boolean
        If (m_Properties.ContainsKey(name)) Then
            Return True
        End If
        Return False
    End Function
    Friend Function GetPropertyValue(ByVal name As String) As String
        If (m_Properties.ContainsKey(name)) Then
            Return m_Properties.Item(name)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Only existing keys are updated, and unknown names are dropped silently, so AddProperty must
    ''' create a key first.
    ''' </summary>
    Friend Sub SetPropertyValue(ByVal name As String, ByVal value As String)
        If (m_Properties.ContainsKey(name)) Then
            m_Properties.Item(name) = value
        End If
    End Sub
    Friend Function AddProperty(ByVal name As String, ByVal value As String) As Boolean
        If Not (m_Properties.ContainsKey(name)) Then
            m_Properties.Add(name, value)
            Return True
        End If
        Return False
    End Function

    Friend Sub LoadPropertiesFromMapEntity(ByVal mapEnt As MFCore.CMapEntity)
        'permit duplicate entries? Or restrict. Forget it.
        Dim key As String = Nothing
        Dim value As String = Nothing
        Dim i As Integer
        For i = 0 To mapEnt.PropertyCount - 1 Step 1
            mapEnt.GetPropertyByIndex(i, key, value)
            ' The first value for a key wins, so later duplicates and keys already present before
            ' loading are kept as they are.
            If (Not (m_Properties.ContainsKey(key))) Then
                m_Properties.Add(key, value)
            End If
        Next
        Dim entConnect As CConnection
        For Each entConnect In mapEnt.m_editor.m_connections
            m_connections.Add(entConnect)
        Next
        'process some properties here
        ProcessProperties()
    End Sub

    Friend Sub FireOutput(ByVal name As String)
        Dim taskCount As Integer
        ' One timer collects every matching connection, and it is registered only when at least
        ' one task was queued.
        Dim newTimer As New CConnectionTimer
        Dim connect As CConnection
        For Each connect In m_connections
            If (connect.m_triggered = False) Then
                If (connect.m_myOutput = name) Then
                    taskCount += 1
                    newTimer.AddTask(connect.m_targetEntity, connect.m_targetInput, connect.m_parameter, connect.m_delay)
                    ' Marking a once-only connection as triggered makes later calls skip it.
                    If (connect.m_onlyOnce = True) Then
                        connect.m_triggered = True
                    End If
                End If
            End If
        Next
        If (taskCount > 0) Then
            g_ObjectManager.AddObject(newTimer)
        End If
    End Sub
    Friend Overridable Sub ProcessInput(ByVal inputName As String, ByVal parameter As String)
        Select Case inputName
            Case "Kill"
                m_BRemoveMe = True
        End Select
    End Sub
    Protected Overridable Sub ProcessProperties()
        If (m_Properties.ContainsKey("targetname")) Then
            m_Name = m_Properties.Item("targetname")
        End If
        If (m_Properties.ContainsKey("health")) Then
            ' CInt throws on non-numeric text, and the value goes through the Health setter, so it
            ' is checked against m_maxHealth as set at that point.
            Me.Health = CInt(m_Properties.Item("health"))
        End If
    End Sub


End Class
