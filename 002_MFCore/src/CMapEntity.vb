' Models one map entity: a set of string properties plus a keyed collection of brushes, together
' with selection, visibility, bounds and a heading derived from them. Properties live in two
' parallel lists, and brushes live in two more (brush and key), so any add or remove must change
' both lists at the same index. AddBrush issues brush keys from m_iLastBrushKey and keeps that
' counter at or above every key it stores. The constructor can build a default box brush with
' BuildBrushBox, which sizes it from the FGD library, places it at the "origin" property and then
' refreshes the entity bounds through BuildBoundingBox. FillPropertiesFromFGD adds class default
' properties.
Imports Microsoft.DirectX
Imports System.Drawing

Partial Public Class CMapEntity

	'Visuals
	Public m_Color As Color

	' == Properties ==
	Private m_PropertyNames As List(Of String)
	''' <summary>
	''' Index i here holds the value for m_PropertyNames(i). Names are kept unique by AddProperty
	''' and the Name setter.
	''' </summary>
	Private m_PropertyValues As List(Of String)

	' == Brushes ==
	Private m_brushes As List(Of CBrush)
	''' <summary>
	''' Parallel to m_brushes: m_brushKeys(i) is the key of m_brushes(i). Lookups search this list
	''' and then index m_brushes.
	''' </summary>
	Private m_brushKeys As List(Of Integer)
	''' <summary>
	''' Highest key issued or seen so far. The next automatic key is this value plus 1.
	''' </summary>
	Public m_iLastBrushKey As Integer

	'Info
	Private Shared m_iTimeStampTotal As Integer = 0
	Private m_iTimeStamp As Integer
	Private m_bSelected As Boolean
	Private m_bPreSelected As Boolean

	Private m_BoundBoxMin As Vector3
	Private m_BoundBoxMax As Vector3
	Private m_BoundingRadius As Single

	Private m_Origin As Vector3
	Public m_centerOffset As Vector3

	Public m_entityType As EMapEntityType
	''' <summary>
	''' -1 means no single brush is picked. SelectIndividualBrush and GetIndividualSelectedBrush
	''' then do nothing and return Nothing.
	''' </summary>
	Private m_SelectedIndividualBrushKey As Integer

	Public m_editor As CEditor

	Public m_modelName As String
	Private m_headingQuaternion As Quaternion

	Public ReadOnly Property Center() As Vector3
		Get
			Return m_Origin + m_centerOffset
		End Get
	End Property

	Public Property Name() As String
		Get
			' The name is the "targetname" property. The getter gives "" when that property is
			' absent, and the setter creates the property if needed.
			If m_PropertyNames.Contains("targetname") Then
				Dim i As Integer = m_PropertyNames.IndexOf("targetname")
				Return m_PropertyValues.Item(i)
			End If
			Return ""
		End Get
		Set(ByVal value As String)
			If m_PropertyNames.Contains("targetname") Then
				Dim i As Integer = m_PropertyNames.IndexOf("targetname")
				m_PropertyValues(i) = value
			Else
				m_PropertyNames.Add("targetname")
				m_PropertyValues.Add(value)
			End If
		End Set
	End Property

	Public ReadOnly Property RotationQuaternion() As Quaternion
		Get
			Return m_headingQuaternion
		End Get
	End Property

	Public ReadOnly Property Visible() As Boolean
		Get
			' Uses the entity's own editor flag. SetVisible changes the flags on each brush's
			' editor instead.
			Return m_editor.m_visGroupShown = 1
		End Get
	End Property

	Public Property SelectedIndividualBrushKey() As Integer
		Get
			Return m_SelectedIndividualBrushKey
		End Get
		Set(ByVal value As Integer)
			m_SelectedIndividualBrushKey = value
		End Set
	End Property

	Public ReadOnly Property BoundBoxMin() As Vector3
		Get
			Return m_BoundBoxMin
		End Get
	End Property

	Public ReadOnly Property BoundBoxMax() As Vector3
		Get
			Return m_BoundBoxMax
		End Get
	End Property

	Public Property BoundingRadius() As Single
		Get
			Return m_BoundingRadius
		End Get
		Set(ByVal value As Single)
			' Negative radii are ignored, so the old value stays.
			If value >= 0 Then
				m_BoundingRadius = value
			End If
		End Set
	End Property

	Public Property Origin() As Vector3
		Get
			Return m_Origin
		End Get
		Set(ByVal value As Vector3)
			m_Origin = value
		End Set
	End Property

	Public ReadOnly Property Brushes() As List(Of CBrush)
		Get
			Return m_brushes
		End Get
	End Property

	Public ReadOnly Property BrushKeys() As List(Of Integer)
		Get
			Return m_brushKeys
		End Get
	End Property

	Public ReadOnly Property BrushCount() As Integer
		Get
			Return m_brushes.Count
		End Get
	End Property

	Public Property TimeStamp() As Integer
		Get
			Return m_iTimeStamp
		End Get
		Set(ByVal value As Integer)
			m_iTimeStamp = value
		End Set
	End Property

	Public Property Selected() As Boolean
		Get
			Return m_bSelected
		End Get
		Set(ByVal value As Boolean)
			' Selecting or deselecting the entity forces the same state on each brush and clears
			' each brush's preselection.
			If m_brushes.Count > 0 Then
				For Each brush As CBrush In m_brushes
					brush.PreSelected = False
					brush.Selected = value
				Next
			End If
			m_bSelected = value
		End Set
	End Property

	Public Property PreSelected() As Boolean
		Get
			Return m_bPreSelected
		End Get
		Set(ByVal value As Boolean)
			If m_brushes.Count > 0 Then
				For Each brush As CBrush In m_brushes
					brush.PreSelected = value
				Next
			End If
			m_bPreSelected = value
		End Set
	End Property

	Public Function GetIndexOfBrush(ByVal key As Integer) As Integer
		Return m_brushKeys.IndexOf(key)
	End Function

	Public Sub SelectIndividualBrush(ByVal selected As Boolean)
		If m_SelectedIndividualBrushKey = -1 Then Exit Sub
		Dim i As Integer = m_brushKeys.IndexOf(m_SelectedIndividualBrushKey)
		If i = -1 Then Exit Sub
		m_brushes(i).Selected = selected
	End Sub

	Public Function GetIndividualSelectedBrush() As CBrush
		If m_SelectedIndividualBrushKey = -1 Then Return Nothing
		Dim i As Integer = m_brushKeys.IndexOf(m_SelectedIndividualBrushKey)
		If i = -1 Then Return Nothing
		Return m_brushes(i)
	End Function

	''' <summary>
	''' With bPreserveKey, the brush keeps its m_key and is dropped if that key is already present,
	''' and -1 is returned. Otherwise it gets the next key: if the last key is 4, the brush gets 5
	''' and 5 is returned.
	''' </summary>
	Public Function AddBrush(ByVal brush As CBrush, Optional ByVal bPreserveKey As Boolean = False) As Integer
		If bPreserveKey = True Then
			If Not m_brushKeys.Contains(brush.m_key) Then
				m_brushKeys.Add(brush.m_key)
				m_brushes.Add(brush)
				If brush.m_key > m_iLastBrushKey Then
					m_iLastBrushKey = brush.m_key
				End If
			End If
			Return -1
		Else
			m_iLastBrushKey += 1
			brush.m_key = m_iLastBrushKey
			If Not m_brushKeys.Contains(brush.m_key) Then
				m_brushKeys.Add(brush.m_key)
				m_brushes.Add(brush)
			End If
			Return m_iLastBrushKey
		End If
	End Function

	''' <summary>
	''' The brush is deselected before it leaves both lists, and the caller receives it. An unknown
	''' key returns Nothing.
	''' </summary>
	Public Function RemoveBrush(ByVal key As Integer) As CBrush
		If m_brushKeys.Contains(key) Then
			Dim i As Integer = m_brushKeys.IndexOf(key)
			Dim brush As CBrush = m_brushes(i)
			brush.Selected = False
			m_brushes.RemoveAt(i)
			m_brushKeys.RemoveAt(i)
			Return brush
		End If
		Return Nothing
	End Function

	Public Function GetBrush(ByVal key As Integer) As CBrush
		If m_brushKeys.Contains(key) Then
			Dim i As Integer = m_brushKeys.IndexOf(key)
			Return m_brushes(i)
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Index is a list position, not a brush key.
	''' </summary>
	Public Function GetBrushByIndex(ByVal index As Integer) As CBrush
		If index >= 0 And index < m_brushes.Count Then
			Return m_brushes(index)
		End If
		Return Nothing
	End Function

	Public Function AddProperty(ByVal name As String, ByVal value As String) As Boolean
		If Not m_PropertyNames.Contains(name) Then
			m_PropertyNames.Add(name)
			m_PropertyValues.Add(value)
			Return True
		End If
		Return False
	End Function

	Public Function RemoveProperty(ByVal name As String) As Boolean
		If m_PropertyNames.Contains(name) Then
			Dim i As Integer = m_PropertyNames.IndexOf(name)
			m_PropertyNames.RemoveAt(i)
			m_PropertyValues.RemoveAt(i)
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' With no properties, the arrays are left exactly as the caller passed them.
	''' </summary>
	Public Sub GetAllProperties(ByRef nameArray As String(), ByRef valArray As String())

		Dim i As Integer = 0
		Dim size As Integer = m_PropertyNames.Count()
		If size = 0 Then Exit Sub
		size -= 1

		ReDim nameArray(0 To size)
		ReDim valArray(0 To size)

		For i = 0 To size
			nameArray(i) = m_PropertyNames(i)
			valArray(i) = m_PropertyValues(i)
		Next
	End Sub

	Public Function PropertyCount() As Integer
		Return m_PropertyNames.Count
	End Function

	''' <summary>
	''' An out-of-range index leaves name and value unchanged.
	''' </summary>
	Public Sub GetPropertyByIndex(ByVal iIndex As Integer, ByRef name As String, ByRef value As String)
		If iIndex >= 0 And iIndex < m_PropertyNames.Count Then
			name = m_PropertyNames(iIndex)
			value = m_PropertyValues(iIndex)
		End If
	End Sub

	Public Function GetClassName() As String
		Dim i As Integer = 0
		Dim lastIndex As Integer = m_PropertyNames.Count - 1
		' The literal text "Nothing" marks a missing classname, and FillPropertiesFromFGD tests
		' for this string.
		Dim className As String = "Nothing"
		For i = 0 To lastIndex
			If m_PropertyNames(i) = "classname" Then
				Return m_PropertyValues(i)
			End If
		Next
		Return className
	End Function

	Public Function GetDescription() As String
		Dim i As Integer = 0
		Dim numProperties As Integer = m_PropertyNames.Count
		Dim description As String = "Nothing"
		For i = 0 To numProperties - 1
			If m_PropertyNames(i) = "classname" Then
				description = m_PropertyValues(i)
			End If
		Next
		For i = 0 To numProperties - 1
			If m_PropertyNames(i) = "targetname" Then
				' For classname "light" and targetname "lamp1", the result is light, then a new
				' line, then "lamp1" in quotes.
				description &= vbNewLine & """" & m_PropertyValues(i) & """"
			End If
		Next
		Return description
	End Function

	Public Function ContainsProperty(ByRef key As String) As Boolean
		Return m_PropertyNames.Contains(key)
	End Function

	Public Function GetPropertyValue(ByRef key As String) As String
		If m_PropertyNames.Contains(key) Then
			Dim i As Integer = m_PropertyNames.IndexOf(key)
			Return m_PropertyValues(i)
		End If
		Return ""
	End Function

	Public Sub SetPropertyValue(ByVal key As String, ByVal value As String)
		If m_PropertyNames.Contains(key) Then
			Dim i As Integer = m_PropertyNames.IndexOf(key)
			m_PropertyValues(i) = value
		End If
	End Sub

	Public Sub CalculateHeadingQuaternion()

		' Needs exactly three whitespace-separated degree values. Any other form, or a number that
		' fails to parse, leaves the previous heading unchanged.
		Dim sAngles As String = GetPropertyValue("angles")
		If sAngles <> "" Then
			Dim split As String() = sAngles.Split()
			If split.Length() = 3 Then
				Try
					' The first value becomes the yaw argument, the third the pitch argument and
					' the second the roll argument, each converted to radians; "0 90 0" gives a
					' roll of pi/2.
					m_headingQuaternion = Quaternion.RotationYawPitchRoll(Math.PI * CSng(split(0)) / 180.0F, Math.PI * CSng(split(2)) / 180.0F, Math.PI * CSng(split(1)) / 180.0F)
				Catch ex As Exception

				End Try
			End If
		End If

	End Sub

	''' <summary>
	''' Sets the shown flag on the editor data of any brush that belongs to one of the given groups.
	''' The entity's own editor flag is not changed.
	''' </summary>
	Public Sub SetVisible(ByVal groups As List(Of Integer), ByVal visible As Boolean)

		Dim shownFlag As Integer = 0
		If visible = True Then shownFlag = 1

		For Each brush As CBrush In m_brushes

			For Each group As Integer In brush.m_editor.m_visgroups
				If groups.Contains(group) Then
					brush.m_editor.m_visGroupShown = shownFlag
				End If
			Next

		Next

	End Sub

	Public Function Clone(Optional ByVal preserveTimestamp As Boolean = True) As CMapEntity

		' False skips the default box, so the copy holds only the cloned brushes added below.
		Dim ret As New CMapEntity(False)
		With ret
			.m_Color = m_Color
			.m_PropertyNames.AddRange(m_PropertyNames)
			.m_PropertyValues.AddRange(m_PropertyValues)
			For Each brush As CBrush In m_brushes
				' The cloned brushes keep their keys, and the key counter is copied afterwards, so
				' new keys in the copy continue from where the source left off.
				.AddBrush(brush.f_Clone, True)
			Next
			.m_iLastBrushKey = m_iLastBrushKey
			If preserveTimestamp = True Then
				.m_iTimeStamp = m_iTimeStamp
			End If
			.m_bSelected = m_bSelected
			.m_bPreSelected = m_bPreSelected
			.m_BoundBoxMin = m_BoundBoxMin
			.m_BoundBoxMax = m_BoundBoxMax
			.m_BoundingRadius = m_BoundingRadius
			.m_Origin = m_Origin
			.m_entityType = m_entityType
			.m_SelectedIndividualBrushKey = m_SelectedIndividualBrushKey
			' The editor data is cloned rather than shared, so visibility changes on the copy do
			' not reach the source.
			.m_editor = m_editor.Clone
			.m_modelName = m_modelName
			.m_headingQuaternion = m_headingQuaternion
			.m_centerOffset = m_centerOffset
		End With
		Return ret

	End Function

	Public Sub ReplaceTexture(ByVal sOldTextureName As String, ByVal sNewTextureName As String)

	End Sub

	''' <summary>
	''' The bounds are shifted directly instead of rebuilt, so they stay consistent with the moved
	''' brushes.
	''' </summary>
	Public Sub Move(ByVal vector As Vector3)

		m_BoundBoxMin = Vector3.Add(m_BoundBoxMin, vector)
		m_BoundBoxMax = Vector3.Add(m_BoundBoxMax, vector)
		m_Origin = Vector3.Add(m_Origin, vector)

		For Each brush As CBrush In m_brushes
			brush.Move(vector, True)
		Next

	End Sub

	''' <summary>
	''' Tests the shifted box against plus or minus C_WORLD on each axis. A max X of 100 moved by 50
	''' fails when C_WORLD is below 150.
	''' </summary>
	Public Function f_WouldMoveExceedWorld(ByVal vector As Vector3) As Boolean

		Dim max As Vector3 = Vector3.Add(BoundBoxMax, vector)
		Dim min As Vector3 = Vector3.Add(BoundBoxMin, vector)

		If max.X > C_WORLD Or max.Y > C_WORLD Or max.Z > C_WORLD Then
			Return True
		End If

		If min.X < -C_WORLD Or min.Y < -C_WORLD Or min.Z < -C_WORLD Then
			Return True
		End If

		Return False

	End Function

	''' <summary>
	''' Sets the bounds to the box around all brushes and the radius to half its diagonal.
	''' </summary>
	Public Sub BuildBoundingBox()

		' Needs at least one brush, because the box starts from brush 0 and then widens to cover
		' every brush.
		m_BoundBoxMin = m_brushes(0).BoundBoxMin
		m_BoundBoxMax = m_brushes(0).BoundBoxMax
		For Each brush As CBrush In m_brushes
			m_BoundBoxMin.X = Math.Min(m_BoundBoxMin.X, brush.BoundBoxMin.X)
			m_BoundBoxMin.Y = Math.Min(m_BoundBoxMin.Y, brush.BoundBoxMin.Y)
			m_BoundBoxMin.Z = Math.Min(m_BoundBoxMin.Z, brush.BoundBoxMin.Z)
			m_BoundBoxMax.X = Math.Max(m_BoundBoxMax.X, brush.BoundBoxMax.X)
			m_BoundBoxMax.Y = Math.Max(m_BoundBoxMax.Y, brush.BoundBoxMax.Y)
			m_BoundBoxMax.Z = Math.Max(m_BoundBoxMax.Z, brush.BoundBoxMax.Z)
		Next
		' A box from (0,0,0) to (32,32,32) has a diagonal of about 55.4, so the radius is about
		' 27.7.
		m_BoundingRadius = Vector3.Subtract(m_BoundBoxMax, m_BoundBoxMin).Length / 2

	End Sub

	Public Sub BuildBrushBox()

		' Without an FGD library, or for a class it does not size, the box is the default 32-unit
		' cube around the origin.
		Dim boxMin As New Vector3(-16.0F, -16.0F, -16.0F)
		Dim boxMax As New Vector3(16.0F, 16.0F, 16.0F)
		If g_FGDLibrary IsNot Nothing Then
			g_FGDLibrary.GetSizeOfEntity(GetClassName, boxMin, boxMax)
		End If

		Dim entityOrigin As New Vector3(0.0F, 0.0F, 0.0F) 'default "origin" setting

		Dim split() As String
		Dim sOrigin As String = GetPropertyValue("origin")
		If sOrigin <> "" Then
			split = sOrigin.Split(New Char() {" "c})
			If split.Length() = 3 Then
				' "origin" must have exactly three space-separated parts. For "64 0 -32" with the
				' default size, the box spans (48,-16,-48) to (80,16,-16).
				entityOrigin = New Vector3(CInt(split(0)), CInt(split(1)), CInt(split(2)))
			End If
		End If

		' Each facet is a plane given by three points.
		Dim facetMinY As New CFacet
		Dim facetMaxZ As New CFacet
		Dim facetMaxX As New CFacet
		Dim facetMaxY As New CFacet
		Dim facetMinZ As New CFacet
		Dim facetMinX As New CFacet
		With facetMinY
			.m_Points(0).X = entityOrigin.X + boxMax.X
			.m_Points(0).Y = entityOrigin.Y + boxMin.Y
			.m_Points(0).Z = entityOrigin.Z + boxMin.Z
			.m_Points(1).X = entityOrigin.X + boxMin.X
			.m_Points(1).Y = entityOrigin.Y + boxMin.Y
			.m_Points(1).Z = entityOrigin.Z + boxMin.Z
			.m_Points(2).X = entityOrigin.X + boxMin.X
			.m_Points(2).Y = entityOrigin.Y + boxMin.Y
			.m_Points(2).Z = entityOrigin.Z + boxMax.Z
			' Each face of the box uses the same texture name, with U and V axes lying in that
			' face's plane and unit scale.
			.m_TextureName = "POINT_ENTITY"
			.m_Rotation = 0.0F
			.m_UAxis = New CTextureUV(1.0F, 0.0F, 0.0F, 0.0F)
			.m_UScale = 1.0F
			.m_VAxis = New CTextureUV(0.0F, 0.0F, -1.0F, 0.0F)
			.m_VScale = 1.0F
		End With
		With facetMaxZ
			.m_Points(0).X = entityOrigin.X + boxMin.X
			.m_Points(0).Y = entityOrigin.Y + boxMin.Y
			.m_Points(0).Z = entityOrigin.Z + boxMax.Z
			.m_Points(1).X = entityOrigin.X + boxMin.X
			.m_Points(1).Y = entityOrigin.Y + boxMax.Y
			.m_Points(1).Z = entityOrigin.Z + boxMax.Z
			.m_Points(2).X = entityOrigin.X + boxMax.X
			.m_Points(2).Y = entityOrigin.Y + boxMax.Y
			.m_Points(2).Z = entityOrigin.Z + boxMax.Z
			.m_TextureName = "POINT_ENTITY"
			.m_Rotation = 0.0F
			.m_UAxis = New CTextureUV(1.0F, 0.0F, 0.0F, 0.0F)
			.m_UScale = 1.0F
			.m_VAxis = New CTextureUV(0.0F, -1.0F, 0.0F, 0.0F)
			.m_VScale = 1.0F
		End With
		With facetMaxX
			.m_Points(0).X = entityOrigin.X + boxMax.X
			.m_Points(0).Y = entityOrigin.Y + boxMax.Y
			.m_Points(0).Z = entityOrigin.Z + boxMin.Z
			.m_Points(1).X = entityOrigin.X + boxMax.X
			.m_Points(1).Y = entityOrigin.Y + boxMin.Y
			.m_Points(1).Z = entityOrigin.Z + boxMin.Z
			.m_Points(2).X = entityOrigin.X + boxMax.X
			.m_Points(2).Y = entityOrigin.Y + boxMin.Y
			.m_Points(2).Z = entityOrigin.Z + boxMax.Z
			.m_TextureName = "POINT_ENTITY"
			.m_Rotation = 0.0F
			.m_UAxis = New CTextureUV(0.0F, 1.0F, 0.0F, 0.0F)
			.m_UScale = 1.0F
			.m_VAxis = New CTextureUV(0.0F, 0.0F, -1.0F, 0.0F)
			.m_VScale = 1.0F
		End With
		With facetMaxY
			.m_Points(0).X = entityOrigin.X + boxMin.X
			.m_Points(0).Y = entityOrigin.Y + boxMax.Y
			.m_Points(0).Z = entityOrigin.Z + boxMin.Z
			.m_Points(1).X = entityOrigin.X + boxMax.X
			.m_Points(1).Y = entityOrigin.Y + boxMax.Y
			.m_Points(1).Z = entityOrigin.Z + boxMin.Z
			.m_Points(2).X = entityOrigin.X + boxMax.X
			.m_Points(2).Y = entityOrigin.Y + boxMax.Y
			.m_Points(2).Z = entityOrigin.Z + boxMax.Z
			.m_TextureName = "POINT_ENTITY"
			.m_Rotation = 0.0F
			.m_UAxis = New CTextureUV(1.0F, 0.0F, 0.0F, 0.0F)
			.m_UScale = 1.0F
			.m_VAxis = New CTextureUV(0.0F, 0.0F, -1.0F, 0.0F)
			.m_VScale = 1.0F
		End With
		With facetMinZ
			.m_Points(0).X = entityOrigin.X + boxMin.X
			.m_Points(0).Y = entityOrigin.Y + boxMax.Y
			.m_Points(0).Z = entityOrigin.Z + boxMin.Z
			.m_Points(1).X = entityOrigin.X + boxMin.X
			.m_Points(1).Y = entityOrigin.Y + boxMin.Y
			.m_Points(1).Z = entityOrigin.Z + boxMin.Z
			.m_Points(2).X = entityOrigin.X + boxMax.X
			.m_Points(2).Y = entityOrigin.Y + boxMin.Y
			.m_Points(2).Z = entityOrigin.Z + boxMin.Z
			.m_TextureName = "POINT_ENTITY"
			.m_Rotation = 0.0F
			.m_UAxis = New CTextureUV(1.0F, 0.0F, 0.0F, 0.0F)
			.m_UScale = 1.0F
			.m_VAxis = New CTextureUV(0.0F, -1.0F, 0.0F, 0.0F)
			.m_VScale = 1.0F
		End With
		With facetMinX
			.m_Points(0).X = entityOrigin.X + boxMin.X
			.m_Points(0).Y = entityOrigin.Y + boxMin.Y
			.m_Points(0).Z = entityOrigin.Z + boxMin.Z
			.m_Points(1).X = entityOrigin.X + boxMin.X
			.m_Points(1).Y = entityOrigin.Y + boxMax.Y
			.m_Points(1).Z = entityOrigin.Z + boxMin.Z
			.m_Points(2).X = entityOrigin.X + boxMin.X
			.m_Points(2).Y = entityOrigin.Y + boxMax.Y
			.m_Points(2).Z = entityOrigin.Z + boxMax.Z
			.m_TextureName = "POINT_ENTITY"
			.m_Rotation = 0.0F
			.m_UAxis = New CTextureUV(0.0F, 1.0F, 0.0F, 0.0F)
			.m_UScale = 1.0F
			.m_VAxis = New CTextureUV(0.0F, 0.0F, -1.0F, 0.0F)
			.m_VScale = 1.0F
		End With

		Dim boxBrush As New CBrush
		Dim sError As String = ""
		With boxBrush
			.AddFacet(facetMinY)
			.AddFacet(facetMaxY)
			.AddFacet(facetMaxZ)
			.AddFacet(facetMinZ)
			.AddFacet(facetMinX)
			.AddFacet(facetMaxX)

			' Turns the six planes into the brush's faces; sError receives any message from that
			' step.
			.BuildBrushFaces(sError, True, False)
		End With

		' The box gets a fresh automatic key, and the bounds are rebuilt because the box is a
		' brush like any other.
		AddBrush(boxBrush)
		BuildBoundingBox()

	End Sub

	''' <summary>
	''' Both make the empty property and brush lists and the editor data; only True sets defaults
	''' and builds the default box here.
	''' </summary>
	Public Sub New(ByVal bInit As Boolean)

		m_PropertyNames = New List(Of String)
		m_PropertyValues = New List(Of String)

		m_brushes = New List(Of CBrush)
		m_brushKeys = New List(Of Integer)

		m_editor = New CEditor

		' Only a True call selects the entity and builds the box. A False call leaves the type,
		' key counter and flags at their defaults for the caller to fill, as Clone does.
		If bInit = True Then
			m_entityType = EMapEntityType.MapEntity_3D

			m_iLastBrushKey = 0

			m_iTimeStamp = 0
			m_bSelected = True
			m_bPreSelected = False

			BuildBrushBox()
		End If
	End Sub

	Public Function f_TraceVector(ByVal start As Vector3, ByVal direction As Vector3, ByRef distance As Single, ByRef brush As CBrush, ByRef face As CFace, ByRef faceIndex As Integer) As Boolean

		' distance starts at the largest Single, so the first hit always wins.
		face = Nothing
		brush = Nothing
		distance = Single.MaxValue

		Dim t_Distance As Single
		Dim t_FaceIndex As Integer

		For Each t_Brush As CBrush In m_brushes
			'Check if the current brush is hit by the collision vector
			If t_Brush.f_TraceVector(start, direction, t_Distance, t_FaceIndex) = True Then
				'If the distance is less than the last recorded distance.
				If t_Distance < distance Then
					'Find which face in the brush is closest to the collision vector.
					distance = t_Distance
					brush = t_Brush
					' Only the nearest hit so far sets faceIndex, so it stays with brush and
					' face.
					faceIndex = t_FaceIndex
					face = brush.m_Faces(faceIndex)
				End If
			End If
		Next

		' The result is True only if at least one brush reported a hit.
		If face Is Nothing Then Return False
		Return True

	End Function

	Public Sub FillPropertiesFromFGD()

		'check if we know what our classname is
		Dim t_ClassName As String = GetClassName()

		' Without a classname there is no FGD class to look up.
		If t_ClassName = "Nothing" Then
			Exit Sub
		End If

		Dim t_FGDEntity As CFGDEntity = Nothing
		If g_FGDLibrary.m_EntityClasses.ContainsKey(t_ClassName) = True Then
			t_FGDEntity = g_FGDLibrary.m_EntityClasses(t_ClassName)
		End If

		If t_FGDEntity Is Nothing Then
			Exit Sub 'don't have enough information to fill anything
		End If

		If t_FGDEntity.m_color IsNot Nothing Then
			' The FGD colour is made fully opaque. Classes without a colour are drawn in white.
			m_Color = Color.FromArgb(255, t_FGDEntity.m_color.R, t_FGDEntity.m_color.G, t_FGDEntity.m_color.B)
		Else
			m_Color = Color.White
		End If
		m_modelName = t_FGDEntity.m_studioModel

		For Each t_FGDEntityField As CFGDEntityLibrary_HalfLife.CFGDEntityField In t_FGDEntity.m_fields.Values
			Select Case t_FGDEntityField.m_type

				Case CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeFlags

					Dim flags As Integer

					' Flags whose default is on are ORed together: defaults of 1 and 4 give
					' spawnflags "5". AddProperty does not overwrite, so an existing spawnflags
					' property is kept.
					For Each t_FGDFlag As CFGDFlags In t_FGDEntityField.m_flags
						If t_FGDFlag.m_defaultSetting = True Then
							flags = flags Or t_FGDFlag.m_optionValue
						End If
					Next

					If flags <> 0 Then
						AddProperty("spawnflags", CStr(flags))
					End If

				Case Else
					' Empty and "0" defaults are not stored, and existing properties keep their
					' current values.
					If t_FGDEntityField.m_defaultvalue <> "" AndAlso t_FGDEntityField.m_defaultvalue <> "0" Then
						AddProperty(t_FGDEntityField.m_name, t_FGDEntityField.m_defaultvalue)
					End If

			End Select
		Next

	End Sub

End Class
