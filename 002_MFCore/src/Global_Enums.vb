' Declares the shared enumerations and small record structures the core library uses for console
' messages, map entities and brushes, 2D tweak handles, models, FGD and config parsing, rendering
' views, material sources and selection. Several enums hold distinct power-of-two values so they
' can be combined with Or and tested with And. The rest are plain lists whose values start at zero
' when none are given. The WAD and PAK structures keep their fields Friend, so only code in this
' assembly can read or fill them.
#Region "Publics"
Public Enum EConsoleMessageType
    Normal = 0
    Warning = 1
    [Error] = 2
    Command = 3
End Enum

#Region "MAP Enums"
''' <summary>
''' Values are distinct bits, so a point drawn with a model is Point Or Modeled, which is 5. A test
''' for either part must use And rather than equality.
''' </summary>
Public Enum EMapEntityType
    Point = 1
    Brush = 2
    ''' <summary>
    ''' A separate bit, combined with Point by Or for entities drawn with a model.
    ''' </summary>
    Modeled = 4
    Unknown = 8
    MapEntity_3D = 16
End Enum

''' <summary>
''' Flags are separate bits and may be combined; NODRAW Or NONSOLID is 5.
''' </summary>
Public Enum EBrushFlags
    NODRAW = 1
    NOCOLLIDE = 2
    NONSOLID = 4
End Enum
#End Region

#Region "2DTWEAK Enums"
Public Enum E2DTweakMode
    Normal = 0
    Rhombus = 1
    Rotate = 2
    VertexEdit = 3
End Enum

Public Enum EHotNodeLocation
    left = 0
    right = 1
    top = 2
    bottom = 3
    topleft = 4
    topright = 5
    bottomleft = 6
    bottomright = 7
    corner = 8
    edge = 9
End Enum
#End Region

#Region "MDL Enums"
Public Enum EModelType
    Mesh = 0
    Triangles = 1
End Enum

''' <summary>
''' Flags passed to CMediaLibrary.CreateNewModelByName.
''' </summary>
Public Enum ECullBackFaces
    CULLBACKFACES = 1
    CANCOLLIDE = 2
End Enum

Public Enum EAnimationBuildingMethod
    ANIMATION_METHOD_NONE = 0
End Enum
#End Region

#Region "FGD Enums"
''' <summary>
''' No values are given, so members count up from zero in the order listed, and reordering them
''' changes their numeric values.
''' </summary>
Public Enum EFGDLineType
    LineTypeUnknown
    LineTypeEOF
    LineTypeEmpty
    LineTypeSolidClass
    LineTypeBaseClass
    LineTypePointClass
    LineTypeOpenBracket
    LineTypeCloseBracket
    LineTypeChoiceOrFlag
    LineTypeHelpText
    LineTypeIncludeFile
    LineTypeNPCClass
    LineTypeFilterClass
End Enum

Public Enum EFGDClassType
    ClassTypeBase
    ClassTypeSolid
    ClassTypePoint
    ClassTypeNPC
    ClassTypeFilter
End Enum

#End Region

#Region "CONFIG Enums"
Public Enum EConfigLineType
    Empty
    Comment
    Entry
    Tag
    Unknown
End Enum
#End Region

#Region "CWAD Enums"
Public Structure CWADMaterial
    Friend m_name As String
    Friend m_width As Integer
    Friend m_height As Integer
    Friend m_dataOffset As Integer
End Structure
#End Region

#Region "CPAK Enums"
Public Structure CPAKEntry
    Friend m_name As String
    Friend m_dataOffset As Integer
    Friend m_fileSize As Integer
End Structure
#End Region

#End Region

#Region "Main Enums"
Public Enum EEntityPropertyType
    TypeVoid
    TypeChoices
    TypeString
    TypeInteger
    TypeFloat
    TypeFlags
    TypeEntityName
    TypeColor255
    TypeModelName
    TypeSpriteName
    TypeSoundName
    TypeDecalName
    TypeAngle
    TypeVector
    TypeTwoVectors
    TypeTextureName
    TypeEntityClass
    TypeBrushFaces
    TypeNameOrClass
End Enum

Public Enum ERenderMode
    WireFrame
    FlatShaded
    Textured
End Enum

Public Enum EViewType
    Top
    Front
    Side
End Enum

''' <summary>
''' SOURCEFILE_ALL is the Or of all three bits, 7, so an And test against it matches every source
''' type.
''' </summary>
Public Enum EMaterialSourceFileType
    WAD = 1
    GCF = 2
    PAK = 4
    SOURCEFILE_ALL = WAD Or GCF Or PAK
End Enum
#End Region

#Region "Selection Enums"
Public Enum ESelectionMode
    Groups
    Objects
    Solids
    Faces
    Vertex
End Enum

#End Region
