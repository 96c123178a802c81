''' <summary>
''' Describes one link from an output to an input on a target entity, with parameter and delay kept
''' as strings and two firing flags.
''' </summary>
Public Class CConnection
  Public m_myOutput, m_targetEntity, m_targetInput, m_parameter, m_delay As String
  Public m_onlyOnce, m_triggered As Boolean

  ''' <summary>
  ''' Field-by-field copy of strings and booleans only, so the copy shares no mutable state with the
  ''' source.
  ''' </summary>
  Public Function Clone() As CConnection
    Dim copy As New CConnection

    copy.m_delay = Me.m_delay
    copy.m_myOutput = Me.m_myOutput
    copy.m_onlyOnce = Me.m_onlyOnce
    copy.m_parameter = Me.m_parameter
    copy.m_targetEntity = Me.m_targetEntity
    copy.m_targetInput = Me.m_targetInput
    copy.m_triggered = Me.m_triggered

    Return copy
  End Function
End Class
