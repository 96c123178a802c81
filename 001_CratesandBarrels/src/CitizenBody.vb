''' <summary>
''' Declares two four-member enums, each numbered from zero upward.
''' </summary>
Public Enum ECitizenBody
    Female1
    Male1
    Female2
    Male2
End Enum

Public Enum ECitizenStatus
    WaitingForTheBus
    TargetedForCapture
    CapturedByCombine
    Falling
End Enum
