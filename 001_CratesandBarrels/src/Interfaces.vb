''' <summary>
''' Shared enums for views, damage, collision, ammo, power-ups, radar, doors, dialogue and level
''' flow, plus integer sound-mode flags and channel constants. Members without an explicit value
''' count upward from zero in declaration order, so inserting or reordering members shifts every
''' later stored number.
''' </summary>
Public Enum EViewDirection
    FORWARD
    BACK
    LEFT
    RIGHT
    TOP
End Enum

Public Enum EBodyType
    ETHEREAL
    FRAGILE
    TOUGH
    UNBREAKABLE
    MASSIVE
End Enum


''' <summary>
''' HEALTHY is 0 and DESTROYED is 5, so a larger value is a later entry in this list.
''' </summary>
Public Enum EHealth
    HEALTHY
    LIGHTLYDAMAGED
    MODERATELYDAMAGED
    HEAVILYDAMAGED
    OFFLINE
    DESTROYED
End Enum

Public Enum EDamageType
    DAMAGE_LASER
    DAMAGE_BULLET
    DAMAGE_GLASS_BOTTLE
    DAMAGE_CONCUSSION
    DAMAGE_ENERGY
    DAMAGE_COLLISION
    DAMAGE_INSULT
    DAMAGE_FALL
End Enum

Public Enum ECollisionCheck
    NONE
    SPHERE
    ELLIPSE
    AABB
    MESH
    BRUSH
End Enum

Public Enum ECollidedObjectType
    NONE
    WORLD
    INTERACTINGOBJECT
End Enum

Public Enum EAmmoType
    Pellets
    Bottles
    Birds
    BigBullets
End Enum

''' <summary>
''' VeryBad is 0, Neutral 2 and VeryGood 4, giving a five-step scale centred on Neutral.
''' </summary>
Public Enum EPlayerRecentAction
    VeryBad
    Bad
    Neutral
    Good
    VeryGood
End Enum

Public Enum EOutputNames
    OnBreak
End Enum

Public Enum EAppearanceOnRadar
    None
    Enemy
    Reward
End Enum

Public Enum EDoorState
    Closed
    Opening
    Open
    Closing
End Enum

Public Enum EPowerUpType
    None
    GunsAkimbo
    QuadDamage
    MegaScore
    TimeBonus
    Shields
    BigBalls
    MultipleBalls
    BigPaddle
End Enum

Friend Enum EScriptedDialogType
    StartLevel
    PlayerKilled
    PlayerFailed
    MissionComplete
    RandomDialogue
End Enum

#Region "Defender"
''' <summary>
''' FacingRight is 0 and FacingLeft 4, with the three turning states between them.
''' </summary>
Public Enum EYawStatus
    FacingRight
    TurningRight
    Turning
    TurningLeft
    FacingLeft
End Enum

Public Enum EGunPosition
    LEFT
    CENTER
    RIGHT
End Enum
#End Region

#Region "Moles"
Public Enum EMoleStatus
    MovingUp
    Hovering
    MovingDown
End Enum
#End Region

#Region "Level"
''' <summary>
''' GetReady is 0, so an unassigned ELevelState field starts at GetReady.
''' </summary>
Friend Enum ELevelState
    GetReady
    Running
    FirstWarning
    SecondWarning
    PlayerSucceeded
    PlayerFailed
    PlayerKilled
    LevelDone
End Enum

Friend Enum ELevelInterrupt
    None
    PlayerKilled
    PlayerSucceeded
    PlayerFailed
    StartGame
End Enum
#End Region

#Region "Fmod"
''' <summary>
''' Each mode except FSOUND_NORMAL is a single bit and can be combined with Or. FSOUND_NORMAL is
''' &amp;H130, which is FSOUND_SIGNED &amp;H100 plus FSOUND_MONO &amp;H20 plus FSOUND_16BITS
''' &amp;H10.
''' </summary>
Public Enum FSOUND_MODES As Integer
    FSOUND_LOOP_OFF = &H1
    FSOUND_LOOP_NORMAL = &H2
    FSOUND_LOOP_BIDI = &H4
    FSOUND_8BITS = &H8
    FSOUND_16BITS = &H10
    FSOUND_MONO = &H20
    FSOUND_STEREO = &H40
    FSOUND_UNSIGNED = &H80
    FSOUND_SIGNED = &H100
    FSOUND_DELTA = &H200
    FSOUND_IT214 = &H400
    FSOUND_IT215 = &H800
    FSOUND_HW3D = &H1000
    FSOUND_2D = &H2000
    FSOUND_STREAMABLE = &H4000
    FSOUND_LOADMEMORY = &H8000
    FSOUND_LOADRAW = &H10000
    FSOUND_MPEGACCURATE = &H20000
    FSOUND_FORCEMONO = &H40000
    FSOUND_HW2D = &H80000
    FSOUND_ENABLEFX = &H100000
    FSOUND_MPEGHALFRATE = &H200000
    FSOUND_XADPCM = &H400000
    FSOUND_VAG = &H800000
    FSOUND_NONBLOCKING = &H1000000
    FSOUND_GCADPCM = &H2000000
    FSOUND_MULTICHANNEL = &H4000000
    FSOUND_USECORE0 = &H8000000
    FSOUND_USECORE1 = &H10000000
    FSOUND_LOADMEMORYIOP = &H20000000
    FSOUND_IGNORETAGS = &H40000000
    ''' <summary>
    ''' &amp;H80000000 sets the sign bit, so as an Integer this value is negative.
    ''' </summary>
    FSOUND_STREAM_NET = &H80000000
    FSOUND_NORMAL = &H130
End Enum

''' <summary>
''' FSOUND_FREE and FSOUND_STEREOPAN are both -1, and FSOUND_SYSTEMCHANNEL and FSOUND_SYSTEMSAMPLE
''' are both -1000, so each pair compares equal.
''' </summary>
Public Enum FSOUND_CHANNELSAMPLEMODE As Integer
    FSOUND_FREE = -1
    FSOUND_UNMANAGED = -2
    FSOUND_ALL = -3
    FSOUND_STEREOPAN = -1
    FSOUND_SYSTEMCHANNEL = -1000
    FSOUND_SYSTEMSAMPLE = -1000
End Enum
#End Region
