''' <summary>
''' Multisampling levels that CGraphicsEngine chooses among.
''' </summary>
Public Enum EAntiAlias
    m2_Samples = 2
    m4_Samples = 4
    m8_Samples = 8
    m16_Samples = 16
End Enum

''' <summary>
''' Passed where CSoundManager takes a volume. UI sounds play at the full volume of 10 that the
''' other calls pass. CSoundManager's own nested ESoundType is a different, private enum.
''' </summary>
Public Enum ESoundType
    UI = 10
End Enum
