Imports System
Imports System.ComponentModel
Imports System.Drawing


''' <summary>
''' Describes one entity class; its field, input and output tables are keyed by name and start
''' empty.
''' </summary>
Public Class CFGDEntity
    Public Sub New()
    End Sub
    Public m_className As String
    Public m_description As String
    Public m_fields As New Dictionary(Of String, CFGDEntityLibrary_HalfLife.CFGDEntityField)
    Public m_inputs As New Dictionary(Of String, CFGDEntityLibrary_HalfLife.CFGDEntityField)
    Public m_outputs As New Dictionary(Of String, CFGDEntityLibrary_HalfLife.CFGDEntityField)
    ''' <summary>
    ''' The range notes say which class types use each field; nothing in this class enforces them.
    ''' </summary>
    Public m_classType As EFGDClassType 'range:point,size:solid
    Public m_color As New CFGDColor 'range:point
    Public m_size As New CFGDSize 'range:point,size:solid
    Public m_iconSprite As String 'TEXTURE - only relevent to POINT.
    Public m_studioModel As String 'TEXTURE - only relevent to POINT.

    ''' <summary>
    ''' True for the point, NPC and filter class types; solid and any other types give False.
    ''' </summary>
    Public ReadOnly Property IsPointEntity() As Boolean
        Get
            If Me.m_classType = EFGDClassType.ClassTypeFilter Or Me.m_classType = EFGDClassType.ClassTypeNPC Or Me.m_classType = EFGDClassType.ClassTypePoint Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only for the solid class type, so an entity can be neither point nor solid.
    ''' </summary>
    Public ReadOnly Property IsSolidEntity() As Boolean
        Get
            If Me.m_classType = EFGDClassType.ClassTypeSolid Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
End Class

''' <summary>
''' Two corner points of a box, X1 to Z1 and X2 to Z2; nothing here orders them.
''' </summary>
Public Class CFGDSize
    Public X1 As Integer
    Public Y1 As Integer
    Public Z1 As Integer
    Public X2 As Integer
    Public Y2 As Integer
    Public Z2 As Integer
End Class
