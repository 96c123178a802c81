''' <summary>
''' Declares three enums, each beginning at zero, and a structure whose m_details list stays Nothing
''' until one is assigned.
''' </summary>
Friend Enum EGameNames
    None
    Defender
    Memory
    Snake
    SpaceInvaders
    WhackAMole
    Tetris
    Breakout
End Enum

Friend Enum EGameState
    None
    InLobby
    InLevelLoad
    InPlay
End Enum

Friend Enum EOrthoGameSize
    Small
    Large
End Enum

Friend Structure Games
    Friend m_title As String
    Friend m_description As String
    Friend m_imageName As String
    Friend m_details As List(Of GameDetails)
End Structure
