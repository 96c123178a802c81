''' <summary>
''' A map consists of a worldspawn plus point and brush entities
''' </summary>
''' <remarks></remarks>
Public Class CMap


    ''' <summary>
    ''' Every map has one worldspawn
    ''' </summary>
    ''' <remarks></remarks>
    Public m_WorldSpawn As CMapEntity = New CMapEntity(False)

    ''' <summary>
    ''' List of point entities in this map
    ''' </summary>
    ''' <remarks>Visibility is handled by CMapEntity</remarks>
    Private m_PointEntities As New SortedList
    Private m_PointEntitiesAlpha() As Integer

    ''' <summary>
    ''' List of brush entities, represented as SortedList, for faster insertion and removal by map loader
    ''' </summary>
    ''' <remarks></remarks>
    Private m_BrushEntities As New SortedList
    Private m_BrushEntitiesAlpha() As Integer

    ''' <summary>
    ''' List of all texture names used by entities or brushes in this map
    ''' </summary>
    ''' <remarks></remarks>
    Public m_TextureNames As New ArrayList

    'Map view boundary
    Public m_cordonMin As Microsoft.DirectX.Vector3
    Public m_cordonMax As Microsoft.DirectX.Vector3
    Public m_cordonActive As Boolean = False

    Public m_versionInfo As New Dictionary(Of String, String)
    Public m_viewSettings As New Dictionary(Of String, String)

    Public m_cameras As New List(Of CCamera)
    Public m_activeCamera As Integer
    Public m_nextCameraIndex As Integer
    'Visibility groups
    Public m_visGroups As New List(Of CGroup)

    'Map object groups
    Public m_groups As New List(Of CGroup)

    ''' <summary>
    ''' Stored as Vector3 for Direct3D; this property converts to and from Vector on every get and
    ''' set.
    ''' </summary>
    Public Property CordonMin() As Vector
        Get
            Return Vector.FromVector3(m_cordonMin)
        End Get
        Set(ByVal value As Vector)
            m_cordonMin = value.ToVector3()
        End Set
    End Property

    Public Property CordonMax() As Vector
        Get
            Return Vector.FromVector3(m_cordonMax)
        End Get
        Set(ByVal value As Vector)
            m_cordonMax = value.ToVector3()
        End Set
    End Property

    ''' <summary>
    ''' Brush entity names are listed first, then point entity names not already seen. Empty names
    ''' are skipped, and each name appears once.
    ''' </summary>
    Public ReadOnly Property EntityNames() As List(Of String)
        Get

            Dim entity As CMapEntity
            Dim names As New List(Of String)

            For Each entity In m_BrushEntities.Values
                If entity.Name <> "" Then
                    If names.Contains(entity.Name) = False Then
                        names.Add(entity.Name)
                    End If
                End If
            Next

            For Each entity In m_PointEntities.Values
                If entity.Name <> "" Then
                    If names.Contains(entity.Name) = False Then
                        names.Add(entity.Name)
                    End If
                End If
            Next

            Return names

        End Get
    End Property

    ''' <summary>
    ''' Starts from zero, so an empty list or one with only negative keys returns 0.
    ''' </summary>
    Public ReadOnly Property HighestPointEntityKey() As Integer
        Get
            Dim key As Integer
            Dim highest As Integer

            For Each key In m_PointEntities.Keys
                If key > highest Then
                    highest = key
                End If
            Next

            Return highest

        End Get
    End Property

    Public ReadOnly Property HighestBrushEntityKey() As Integer
        Get
            Dim key As Integer
            Dim highest As Integer

            For Each key In m_BrushEntities.Keys
                If key > highest Then
                    highest = key
                End If
            Next

            Return highest

        End Get
    End Property

    ''' <summary>
    ''' Get the number of non-brush entities in the map
    ''' </summary>
    ''' <returns>Integer value</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PointEntityCount() As Integer
        Get

            Return m_PointEntities.Count

        End Get
    End Property

    ''' <summary>
    ''' The number of brush entities in the map
    ''' </summary>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BrushEntityCount() As Integer
        Get

            Return m_BrushEntities.Count

        End Get
    End Property

    Public ReadOnly Property WorldBrushCount() As Integer
        Get

            Return m_WorldSpawn.BrushCount

        End Get
    End Property

    ''' <summary>
    ''' Clear and reset entity lists
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearPointEntities()
        Me.m_PointEntities.Clear()
        ' Count is now zero, and the alpha lookups check Count, so the single leftover slot is
        ' never read.
        ReDim m_PointEntitiesAlpha(0)
    End Sub

    Public Sub SetObjectVisibility(ByVal groups As List(Of Integer), ByVal visible As Boolean)

        Dim entity As CMapEntity

        ' The worldspawn, brush and point entities all get the same groups and flag.
        m_WorldSpawn.SetVisible(groups, visible)

        For Each entity In Me.m_BrushEntities.Values
            entity.SetVisible(groups, visible)
        Next

        For Each entity In Me.m_PointEntities.Values
            entity.SetVisible(groups, visible)
        Next

    End Sub

    ''' <summary>
    ''' Add a texture name to the list
    ''' </summary>
    ''' <param name="name">Texture filename</param>
    ''' <remarks>Texture name list is compiled from brushes and entities on load.</remarks>
    Public Sub AddTextureName(ByVal name As String)

        ' Empty names never enter the texture list.
        If name = "" Then
            'Don't add empty names
            Exit Sub
        End If


        ' ArrayList.Contains uses string equality, which is case-sensitive, so "Wall.bmp" and
        ' "wall.bmp" are both kept.
        If m_TextureNames.Contains(name) = False Then
            m_TextureNames.Add(name)
        End If

    End Sub

    ''' <summary>
    ''' Add a brush entity to the map
    ''' </summary>
    ''' <param name="entity">Brush entity object</param>
    ''' <remarks></remarks>
    Public Sub AddBrushEntity(ByVal entity As CMapEntity, Optional ByVal bRebuildAlpha As Boolean = True)

        ' The type is set even when the key already exists and the entity is not added.
        entity.m_entityType = EMapEntityType.Brush

        ' Entities are keyed by TimeStamp, so a second entity with the same TimeStamp is dropped
        ' without notice.
        If m_BrushEntities.ContainsKey(entity.TimeStamp) = False Then
            'Add entity to collection
            m_BrushEntities.Add(entity.TimeStamp, entity)

            ' Callers passing False must call RebuildBrushAlpha before any alpha lookup, or the
            ' index will not match the list.
            If bRebuildAlpha = True Then
                RebuildBrushAlpha()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Rebuilds the class-name order over list positions. Slot k holds the position of the k-th
    ''' brush entity by class name. Positions shift on every add or remove, so this must run after
    ''' each change.
    ''' </summary>
    Public Sub RebuildBrushAlpha()

        Dim iCount As Integer
        Dim i As Integer
        Dim className As String
        Dim nextClassName As String
        Dim iTemp As Integer
        Dim bSorted As Boolean

        iCount = m_BrushEntities.Count

        ' With no entities this gives an empty array and the passes below do nothing.
        ReDim m_BrushEntitiesAlpha(iCount - 1)

        'Maintain alphabetical index
        For i = 0 To iCount - 1
            m_BrushEntitiesAlpha(i) = i
        Next

        If iCount = 1 Then
            Exit Sub
        End If

        ' bSorted is True only when a full pass made no swap, so the loop ends after the first
        ' clean pass. For example, names C,A,B take two swapping passes and one clean pass.
        Do
            bSorted = True
            For i = 0 To iCount - 2

                className = CType(m_BrushEntities.GetByIndex(m_BrushEntitiesAlpha(i)), CMapEntity).GetClassName
                nextClassName = CType(m_BrushEntities.GetByIndex(m_BrushEntitiesAlpha(i + 1)), CMapEntity).GetClassName

                If className > nextClassName Then
                    bSorted = False
                    iTemp = m_BrushEntitiesAlpha(i)
                    m_BrushEntitiesAlpha(i) = m_BrushEntitiesAlpha(i + 1)
                    m_BrushEntitiesAlpha(i + 1) = iTemp
                End If
            Next
        Loop Until bSorted = True


    End Sub

    ''' <summary>
    ''' Add a point entity to the map
    ''' </summary>
    ''' <param name="entity">Point entity object</param>
    ''' <remarks></remarks>
    Public Sub AddPointEntity(ByVal entity As CMapEntity, Optional ByVal bRebuildAlpha As Boolean = True)

        entity.m_entityType = EMapEntityType.Point

        If m_PointEntities.ContainsKey(entity.TimeStamp) = False Then
            'Add entity to collection
            m_PointEntities.Add(entity.TimeStamp, entity)

            If bRebuildAlpha = True Then
                RebuildPointAlpha()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Same ordering as RebuildBrushAlpha, built over the point entity list.
    ''' </summary>
    Public Sub RebuildPointAlpha()

        Dim iCount As Integer
        Dim i As Integer
        Dim className As String
        Dim nextClassName As String
        Dim iTemp As Integer
        Dim bSorted As Boolean

        iCount = m_PointEntities.Count

        ' With no entities this gives an empty array and the passes below do nothing.
        ReDim m_PointEntitiesAlpha(iCount - 1)

        'Maintain alphabetical index
        For i = 0 To iCount - 1
            m_PointEntitiesAlpha(i) = i
        Next

        'There's nothing to do with 1 item
        If iCount = 1 Then
            Exit Sub
        End If

        'There's more than one item so bubble sort it
        Do
            ' True means this pass made no swap, and the loop ends on that.
            bSorted = True
            For i = 0 To iCount - 2

                className = CType(m_PointEntities.GetByIndex(m_PointEntitiesAlpha(i)), CMapEntity).GetClassName
                nextClassName = CType(m_PointEntities.GetByIndex(m_PointEntitiesAlpha(i + 1)), CMapEntity).GetClassName

                If className > nextClassName Then
                    bSorted = False
                    iTemp = m_PointEntitiesAlpha(i)
                    m_PointEntitiesAlpha(i) = m_PointEntitiesAlpha(i + 1)
                    m_PointEntitiesAlpha(i + 1) = iTemp
                End If
            Next
        Loop Until bSorted = True

    End Sub

    ''' <summary>
    ''' Get a reference to a given brush entity
    ''' </summary>
    ''' <param name="i">Index of the brush entity to retrieve</param>
    ''' <returns>CMapEntity 'brush entity'</returns>
    ''' <remarks>Beware of saving maps immediately after using this function, if indexes have moved, damage will be done.</remarks>
    Public Function GetBrushEntityByIndex(ByVal i As Integer) As CMapEntity

        'Range checking
        If i >= 0 And i < m_BrushEntities.Count Then
            ' This index is the position in key (TimeStamp) order, not in name order, and it
            ' changes after any add or remove.
            Return CType(m_BrushEntities.GetByIndex(i), CMapEntity)
        Else
            Return Nothing
        End If

    End Function

    Public Function GetPointEntityByIndex(ByVal i As Integer) As CMapEntity

        'Range checking
        If i >= 0 And i < m_PointEntities.Count Then
            Return CType(m_PointEntities.GetByIndex(i), CMapEntity)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Relies on RebuildPointAlpha having run since the last change. The check is against Count,
    ''' not against the length of the alpha array.
    ''' </summary>
    Public Function GetPointEntityByAlpha(ByVal i As Integer) As CMapEntity

        'Range checking
        If i >= 0 And i < m_PointEntities.Count Then

            Return CType(m_PointEntities.GetByIndex(m_PointEntitiesAlpha(i)), CMapEntity)
        Else
            Return Nothing
        End If

    End Function

    Public Function GetBrushEntityByAlpha(ByVal i As Integer) As CMapEntity

        'Range checking
        If i >= 0 And i < m_BrushEntities.Count Then

            Return CType(m_BrushEntities.GetByIndex(m_BrushEntitiesAlpha(i)), CMapEntity)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' With usealpha set, i is first mapped from name order to list position. Returns Nothing when
    ''' i is out of range.
    ''' </summary>
    Public Function f_RemoveBrushEntity(ByVal i As Integer, Optional ByVal usealpha As Boolean = False) As CMapEntity

        If i >= 0 And i < m_BrushEntities.Count Then

            If usealpha = True Then
                i = m_BrushEntitiesAlpha(i)
            End If


            Dim entity As CMapEntity = CType(m_BrushEntities.GetByIndex(i), CMapEntity)
            ' RemoveAt shifts every later position down by one, so the alpha index must be rebuilt
            ' right away.
            m_BrushEntities.RemoveAt(i)

            'Remove alphabetical reference from index
            RebuildBrushAlpha()

            Return entity
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' With usealpha set, i is first mapped from name order to list position. Returns Nothing when
    ''' i is out of range.
    ''' </summary>
    Public Function f_RemovePointEntity(ByVal i As Integer, Optional ByVal usealpha As Boolean = False) As CMapEntity

        If i >= 0 And i < m_PointEntities.Count Then

            If usealpha = True Then
                i = m_PointEntitiesAlpha(i)
            End If


            Dim entity As CMapEntity = CType(m_PointEntities.GetByIndex(i), CMapEntity)
            ' RemoveAt shifts every later position down by one, so the alpha index must be rebuilt
            ' right away.
            m_PointEntities.RemoveAt(i)

            'Remove alphabetical reference from index
            RebuildPointAlpha()

            Return entity
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Removing by key is independent of positions, but the alpha index still needs rebuilding.
    ''' </summary>
    Public Function f_RemovePointEntityByKey(ByVal key As Integer) As CMapEntity

        If m_PointEntities.ContainsKey(key) = True Then

            'Direct reference for safety
            Dim entity As CMapEntity = CType(m_PointEntities.Item(key), CMapEntity)

            m_PointEntities.Remove(key)

            'Remove alphabetical reference from index
            RebuildPointAlpha()

            Return entity
        End If

        Return Nothing

    End Function

    Public Function f_RemoveBrushEntityByKey(ByVal key As Integer) As CMapEntity

        If m_BrushEntities.ContainsKey(key) = True Then

            'Direct reference for safety
            Dim entity As CMapEntity = CType(m_BrushEntities.Item(key), CMapEntity)

            m_BrushEntities.Remove(key)

            'Remove alphabetical reference from index
            RebuildBrushAlpha()

            Return entity
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns -1 when i is out of range. DirectCast requires the stored keys to be boxed Integers.
    ''' </summary>
    Public Function f_GetBrushEntityKey(ByVal i As Integer, Optional ByVal usealpha As Boolean = False) As Integer

        If i >= 0 And i < m_BrushEntities.Count Then

            If usealpha = True Then
                i = m_BrushEntitiesAlpha(i)
            End If

            'Translate check direct hash or index to reference
            Return DirectCast(m_BrushEntities.GetKey(i), Integer)

        End If

        Return -1

    End Function

    ''' <summary>
    ''' Returns -1 when i is out of range. DirectCast requires the stored keys to be boxed Integers.
    ''' </summary>
    Public Function f_GetPointEntityKey(ByVal i As Integer, Optional ByVal usealpha As Boolean = False) As Integer

        If i >= 0 And i < m_PointEntities.Count Then

            If usealpha = True Then
                i = m_PointEntitiesAlpha(i)
            End If

            'Translate check direct hash or index to reference
            Return DirectCast(m_PointEntities.GetKey(i), Integer)

        End If

        Return -1

    End Function

    Public Function f_GetPointEntityByKey(ByVal key As Integer) As CMapEntity

        If m_PointEntities.ContainsKey(key) = True Then

            'Direct reference for safety
            Return CType(m_PointEntities.Item(key), CMapEntity)

        End If

        Return Nothing

    End Function

    Public Function f_GetBrushEntityByKey(ByVal key As Integer) As CMapEntity

        If m_BrushEntities.ContainsKey(key) = True Then

            'Direct reference for safety
            Return CType(m_BrushEntities.Item(key), CMapEntity)

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' The position returned holds only until the next add or remove. Returns -1 for an unknown
    ''' key.
    ''' </summary>
    Public Function f_GetBrushEntityIndex(ByVal key As Integer) As Integer

        If m_BrushEntities.ContainsKey(key) = True Then

            'Direct reference for safety
            Return m_BrushEntities.IndexOfKey(key)

        End If

        Return -1

    End Function

    ''' <summary>
    ''' The position returned holds only until the next add or remove. Returns -1 for an unknown
    ''' key.
    ''' </summary>
    Public Function f_GetPointEntityIndex(ByVal key As Integer) As Integer

        If m_PointEntities.ContainsKey(key) = True Then

            'Direct reference for safety
            Return m_PointEntities.IndexOfKey(key)

        End If

        Return -1

    End Function

End Class
