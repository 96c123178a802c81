''' <summary>
''' Seven values with None first, so None is the zero default.
''' </summary>
Public Enum EControlName
    None
    ProgressBar_Shields
    ProgressBar_Hull
    Score
    Current_Weapon
    Ammo
    Timer
End Enum
