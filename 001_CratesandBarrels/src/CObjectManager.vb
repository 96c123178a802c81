' Keeps every live game object in a dictionary keyed by an integer handle, and drives those
' objects each frame. OnFrameUpdate runs Think and the per-frame update, gathers objects flagged
' for removal, and removes them afterwards. During play it then tests the player, and each moving
' interacting object, against the world and against other objects, and passes each hit to the
' active game. RenderObjects sets m_culled from the view frustum, and TraceRay later skips culled
' objects, so ray queries depend on the last render. Device events go to every render object, and
' removal releases each removed object's device resources.
Imports MFCore
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Drawing


Public Class CObjectManager

	''' <summary>
	''' Handle-to-object map; the handles come from m_lastHandle, so enumeration order follows the
	''' order in which objects were added.
	''' </summary>
	Private m_ActiveObjects As Dictionary(Of Integer, CBaseObject) = New Dictionary(Of Integer, CBaseObject)
	''' <summary>
	''' Handles queued for removal during a pass; RemoveDeadObjects removes them afterwards so that
	''' key lookups later in the same pass still succeed.
	''' </summary>
	Private m_deadKeys As List(Of Integer) = New List(Of Integer)
	''' <summary>
	''' Last handle issued; it starts at 0, so the first object gets handle 1, and it is only reset
	''' by PurgeAllObjects.
	''' </summary>
	Private m_lastHandle As Integer
    ''' <summary>
    ''' When False, OnFrameUpdate still updates objects but skips every collision test.
    ''' </summary>
    Friend m_detectCollisions As Boolean = True

	''' <summary>
	''' Returns a new handle, counting 1, 2, 3 and so on; Nothing is not stored and yields -1, which
	''' GetObject rejects.
	''' </summary>
	Friend Function AddObject(ByVal obj As CBaseObject) As Integer
		If Not (obj Is Nothing) Then
			m_lastHandle += 1
			m_ActiveObjects.Add(m_lastHandle, obj)
			Return m_lastHandle
		End If
		Return -1
	End Function

	Friend Function GetObject(ByVal index As Integer) As CBaseObject
		' The range check rejects -1 and never-issued handles before the key lookup; removed
		' handles fail the Contains test, so they give Nothing.
		If index >= 0 AndAlso index <= m_lastHandle AndAlso m_ActiveObjects.Keys.Contains(index) Then
			Return m_ActiveObjects(index)
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Linear search that returns the first match in enumeration order, so with duplicate names the
	''' earliest-added object wins; an empty name never matches.
	''' </summary>
	Friend Function GetObject(ByVal targetname As String) As CBaseObject
		Dim pObj As CBaseObject = Nothing, index As Integer
		For Each index In m_ActiveObjects.Keys
			If Not targetname = "" AndAlso m_ActiveObjects(index).m_Name = targetname Then
				pObj = m_ActiveObjects(index)
				Exit For
			End If
		Next
		Return pObj
	End Function

	Friend Function GetObjectsByType(ByVal t As Type) As Integer()
		Dim targets As List(Of Integer) = New List(Of Integer)
		Dim index As Integer
		For Each index In m_ActiveObjects.Keys
			' Uses Is on the exact runtime type, so instances of subclasses of t are not returned.
			If m_ActiveObjects(index).GetType Is t Then targets.Add(index)
		Next
		Return targets.ToArray
	End Function

	Friend Sub RenderObjects(ByVal device As Microsoft.DirectX.Direct3D.Device)
		Dim renderObj As CRenderObject, obj As CBaseObject
		For Each obj In m_ActiveObjects.Values
			If TypeOf obj Is CRenderObject Then
				renderObj = CType(obj, CRenderObject)
                ' Objects outside the frustum or flagged for removal are not drawn and are marked
                ' culled, which also hides them from TraceRay until the next render.
                If IsInFrustum(renderObj.m_Position, renderObj.m_radius) AndAlso Not renderObj.m_BRemoveMe Then
					renderObj.m_culled = False
					renderObj.Render(device)
				Else
					renderObj.m_culled = True
				End If
			End If
		Next
	End Sub

	Friend Sub DrawRadar(ByVal device As Microsoft.DirectX.Direct3D.Device, ByVal blipMesh As Mesh, ByVal matrixScale As Matrix)
		Dim blipMaterial As Material, interactingObj As CInteractingObject, obj As CBaseObject
		For Each obj In m_ActiveObjects.Values
			If TypeOf obj Is CInteractingObject Then
				interactingObj = CType(obj, CInteractingObject)
				' With DirectX row vectors the translation is applied before the scale, so the
				' world position itself shrinks into radar space: a position of (100, 0, 0) with a
				' scale of 0.01 draws the blip at (1, 0, 0).
				device.Transform.World = Matrix.Translation(interactingObj.m_Position) * matrixScale
				' Only Enemy and Reward objects draw a blip; any other radar appearance draws
				' nothing.
				Select Case interactingObj.m_appearanceOnRadar
					Case EAppearanceOnRadar.Enemy
						blipMaterial.Ambient = Color.Red
						blipMaterial.Diffuse = Color.Red
						device.Material = blipMaterial
						blipMesh.DrawSubset(0)
					Case EAppearanceOnRadar.Reward
						blipMaterial.Ambient = Color.Green
						blipMaterial.Diffuse = Color.Green
						device.Material = blipMaterial
						blipMesh.DrawSubset(0)
				End Select
			End If
		Next
	End Sub

	''' <summary>
	''' Only render objects receive Spawn; other object kinds are skipped.
	''' </summary>
	Friend Sub CallSpawnOnObjects()
		For Each obj As CBaseObject In m_ActiveObjects.Values
			If TypeOf obj Is CRenderObject Then
				CType(obj, CRenderObject).Spawn()
			End If
		Next
	End Sub

	''' <summary>
	''' Each device lifecycle event below is forwarded only to render objects, in dictionary order.
	''' </summary>
	Public Sub OnCreateDevice(ByVal device As Microsoft.DirectX.Direct3D.Device)
		For Each obj As CBaseObject In m_ActiveObjects.Values
			If TypeOf obj Is CRenderObject Then
				CType(obj, CRenderObject).OnCreateDevice(device)
			End If
		Next
	End Sub

	Public Sub OnResetDevice(ByVal device As Microsoft.DirectX.Direct3D.Device)
		For Each obj As CBaseObject In m_ActiveObjects.Values
			If TypeOf obj Is CRenderObject Then
				CType(obj, CRenderObject).OnResetDevice(device)
			End If
		Next
	End Sub

	Public Sub OnLostDevice()
		For Each obj As CBaseObject In m_ActiveObjects.Values
			If TypeOf obj Is CRenderObject Then
				CType(obj, CRenderObject).OnLostDevice()
			End If
		Next
	End Sub

	Public Sub OnDestroyDevice()
		For Each obj As CBaseObject In m_ActiveObjects.Values
			If TypeOf obj Is CRenderObject Then
				CType(obj, CRenderObject).OnDestroyDevice()
			End If
		Next
	End Sub

	Friend Sub OnFrameUpdate()
		' Drops entries left over from the previous pass or from PurgeTemporaryObjects.
		m_deadKeys.Clear()
		Dim interactingObj As CInteractingObject, index As Integer
		' Iterates over a snapshot of the keys, so objects added during this pass are left out and
		' get their first update next frame.
		Dim allKeys() As Integer = m_ActiveObjects.Keys.ToArray
		For Each index In allKeys
			Dim obj As CBaseObject = m_ActiveObjects(index)
			' A flagged object is neither thought nor updated; it is queued and removed once the
			' loop ends.
			If obj.m_BRemoveMe Then
				m_deadKeys.Add(index)
			Else
				' Think runs only once the elapsed time passes the object's next think time. If
				' Think flags the object, its update is skipped, but it is not queued until the
				' next frame's pass.
				If g_elapsedTime > obj.m_nextThinkTime Then obj.Think()
				If Not obj.m_BRemoveMe Then obj.OnFrameUpdate()
			End If
		Next
		' Removal happens before the collision tests so that removed objects are never tested or
		' reported.
		RemoveDeadObjects()

		If g_BaseForm.GameState <> EGameState.InPlay Then Return
		If m_detectCollisions = False Then Return

		Dim vecHitNormal As Vector3, vecHitPoint As Vector3
		' The player is tested against the world first and then against objects; both tests write
		' into the same hit normal and hit point.
		If g_world.CheckCollisions(g_player, vecHitNormal, vecHitPoint) = True Then
			g_BaseForm.m_activeGame.PlayerHitWorld(vecHitNormal, vecHitPoint)
		End If
		' CheckCollisions assigns the hit object only on a hit.
		interactingObj = Nothing
		If CheckCollisions(g_player, interactingObj, vecHitNormal, vecHitPoint) = True Then
			' Marking the object hit by the player keeps it out of the mover loop below, and out
			' of later CheckCollisions calls, which skip tested objects.
			interactingObj.m_collisionTested = True
			g_BaseForm.m_activeGame.PlayerHitObject(interactingObj, vecHitNormal, vecHitPoint)
		End If
        ' Takes a fresh snapshot, since the hit handlers above run before this loop.
        Dim allObjectKeys() As Integer = m_ActiveObjects.Keys.ToArray
		For Each index In allObjectKeys
			Dim obj As CBaseObject = m_ActiveObjects(index)
			' Brush objects never act as the mover here; they can only be hit.
			If TypeOf obj Is CInteractingObject AndAlso Not (TypeOf obj Is CBrushObject) Then
				interactingObj = CType(obj, CInteractingObject)
				' Only unflagged, untested objects with positive speed are tested as movers, so
				' objects at zero speed are tested only as targets.
				If Not interactingObj.m_BRemoveMe AndAlso _
						Not interactingObj.m_collisionTested AndAlso _
						interactingObj.Speed > 0 Then
					' Set before testing so the mover cannot be picked again as a target later in
					' the loop.
					interactingObj.m_collisionTested = True

					Dim hitObject As CInteractingObject = Nothing
					' Objects at rest on the world skip the world test. A world hit ends the
					' object's testing for this frame, so at most one collision is reported per
					' mover.
					If Not interactingObj.m_atRestOnWorld AndAlso g_world.CheckCollisions(interactingObj, vecHitNormal, vecHitPoint) = True Then
						g_BaseForm.m_activeGame.ObjectHitWorld(interactingObj, vecHitNormal, vecHitPoint)
					Else
						If CheckCollisions(interactingObj, hitObject, vecHitNormal, vecHitPoint) = True Then
							' Marks the target so it is not tested again as a mover in this frame.
							hitObject.m_collisionTested = True
							g_BaseForm.m_activeGame.ObjectHitObject(interactingObj, hitObject, vecHitNormal, vecHitPoint)
						End If
					End If
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' hitObj is only assigned on a hit, and the result tests hitObj for Nothing, so callers must pass
	''' Nothing in. Culled, non-colliding and ethereal objects are ignored.
	''' </summary>
	Friend Function TraceRay(ByVal vecStart As Vector3, ByVal vecDirection As Vector3, ByRef hitObj As CInteractingObject, ByRef vecHitPoint As Vector3, ByRef vecHitNormal As Vector3) As Boolean
		' minDist holds the distance to the nearest hit so far; starting it at Single.MaxValue
		' means the first hit is always accepted.
		Dim interactingObj As CInteractingObject = Nothing, minDist As Single = Single.MaxValue
		For Each obj As CBaseObject In m_ActiveObjects.Values
			If TypeOf obj Is CInteractingObject Then
				interactingObj = CType(obj, CInteractingObject)
				If interactingObj.m_culled = False AndAlso _
						interactingObj.m_collisionCheckType <> ECollisionCheck.NONE AndAlso _
						interactingObj.m_bodyType <> EBodyType.ETHEREAL Then	 'Ignore, if object culled, or collisions disallowed
					Select Case interactingObj.m_collisionCheckType
						Case ECollisionCheck.SPHERE	'Base collision check on bounding sphere
							If Geometry.SphereBoundProbe(interactingObj.BoundingSphereCenter, interactingObj.m_radius, vecStart, vecDirection) Then
								Dim t_hc, t_offset As Single, vecHitCenter, vecHyp, vecHit As Vector3
								t_hc = VecPointMinDist(vecStart, vecDirection, interactingObj.BoundingSphereCenter)
								' Treating t_hc as the distance from the centre to the ray,
								' t_offset is half the chord: a radius of 5 and t_hc of 3 give 4.
								t_offset = Math.Sqrt(interactingObj.m_radius * interactingObj.m_radius - t_hc * t_hc)
								' (0, -dz, dy) is perpendicular to the ray direction, so adding
								' t_hc along it and backing off t_offset along the ray places the
								' hit at the ray's entry into the sphere.
								vecHitCenter = t_hc * New Vector3(0, -vecDirection.Z, vecDirection.Y)
								vecHyp = -t_offset * vecDirection
								vecHit = interactingObj.BoundingSphereCenter + vecHitCenter + vecHyp
								If Vector3.Length(vecHit - vecStart) < minDist Then	'New point is closer than old point
									minDist = Vector3.Length(vecHit - vecStart)
									hitObj = interactingObj
									vecHitPoint = vecHit
									vecHitNormal = Vector3.Normalize(vecHit - hitObj.BoundingSphereCenter)
								End If
							End If
						Case ECollisionCheck.AABB
							' For boxes the reported point is the object's position and the normal
							' is the reversed ray, and distance is measured to that position, not
							' to the box surface.
							If Geometry.BoxBoundProbe(interactingObj.m_bbMin + interactingObj.m_Position, interactingObj.m_bbMax + interactingObj.m_Position, vecStart, vecDirection) Then
								If Vector3.Length(interactingObj.m_Position - vecStart) < minDist Then	'New point is closer than old point
									minDist = Vector3.Length(interactingObj.m_Position - vecStart)
									hitObj = interactingObj
									vecHitPoint = interactingObj.m_Position
									vecHitNormal = -vecDirection
								End If
							End If
						Case ECollisionCheck.BRUSH
							If TypeOf interactingObj Is CBrushObject Then
								' The cheap bounding-sphere probe rejects misses before the
								' brush's own ray trace runs.
								If Geometry.SphereBoundProbe(interactingObj.BoundingSphereCenter, interactingObj.m_radius, vecStart, vecDirection) Then
									Dim vecHit As Vector3, vecNormal As Vector3
									If CType(interactingObj, CBrushObject).TraceRay(vecStart, vecDirection, vecHit, vecNormal) Then
										If Vector3.Length(vecHit - vecStart) < minDist Then	'New point is closer than old point
											minDist = Vector3.Length(vecHit - vecStart)
											hitObj = interactingObj
											vecHitPoint = vecHit
											vecHitNormal = vecNormal
										End If
									End If
								End If
							End If
					End Select
				End If
			End If
		Next
		If Not hitObj Is Nothing Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Tests one object against every other untested interacting object, using centres predicted
	''' one step ahead. It dispatches on the other object's check type, then on the selected
	''' object's type, and returns the first overlap in dictionary order, which may not be the
	''' nearest. The hit object is assigned only on success.
	''' </summary>
	Private Function CheckCollisions(ByVal selectedObject As CInteractingObject, ByRef hitObj As CInteractingObject, ByRef vecHitNormal As Vector3, ByRef vecHitPoint As Vector3) As Boolean
		If selectedObject.m_collisionCheckType = ECollisionCheck.NONE Then
			Return False
		End If
        Dim distToObj As Single, t_dist As Single
        ' Predicted centre is the current centre plus velocity times g_deltaTime.
        Dim selectedNextPos As Vector3 = selectedObject.BoundingSphereCenter + selectedObject.m_velocity * g_deltaTime

		For Each p As CBaseObject In m_ActiveObjects.Values
			If TypeOf p Is CInteractingObject Then
				Dim otherObj As CInteractingObject = CType(p, CInteractingObject)
				If otherObj.m_collisionTested = False Then
					If otherObj Is selectedObject Then Continue For
					If otherObj.m_collisionCheckType <> ECollisionCheck.NONE Then
						' Pairs of projectiles are skipped.
						If TypeOf selectedObject Is CProjectile AndAlso TypeOf otherObj Is CProjectile Then Continue For	'Projectiles can't hit other projectiles
						Dim otherNextPos As Vector3 = otherObj.BoundingSphereCenter + otherObj.m_velocity * g_deltaTime	'Account for movement of colliding objects
                        ' Broad phase on the predicted spheres: centres 3 apart with radii of 2
                        ' and 2 give -1, which is an overlap; the narrow tests below run only when
                        ' this is negative.
                        distToObj = (otherNextPos - selectedNextPos).Length() - (otherObj.m_radius + selectedObject.m_radius)
						If distToObj < 0 Then
							' The midpoint of the predicted centres is the default hit point; the
							' box and brush branches overwrite it.
							vecHitPoint = selectedNextPos + 0.5F * (otherNextPos - selectedNextPos)
							Select Case otherObj.m_collisionCheckType
								Case ECollisionCheck.SPHERE
									Select Case selectedObject.m_collisionCheckType
										Case ECollisionCheck.SPHERE
											hitObj = otherObj
											' For two spheres the broad-phase overlap is itself
											' the hit, and the normal points from the other object
											' toward the selected one.
											vecHitNormal = Vector3.Normalize(selectedObject.BoundingSphereCenter - hitObj.BoundingSphereCenter)
											Return True
										Case ECollisionCheck.ELLIPSE
											' Takes the point on the other sphere's surface
											' nearest the selected object and tests it against the
											' selected ellipse in the Y-Z plane only. With A = 2,
											' B = 1 and offsets y = 1, z = 0.5: 1/4 + 0.25/1 = 0.5
											' < 1, so it hits.
											Dim vecNormal As Vector3 = Vector3.Normalize(selectedNextPos - otherNextPos)
											Dim vecExtreme As Vector3 = (otherObj.m_radius * vecNormal) + otherNextPos
											If ((vecExtreme.Y - selectedNextPos.Y) ^ 2 / (selectedObject.m_semimajorA * selectedObject.m_semimajorA)) + _
													((vecExtreme.Z - selectedNextPos.Z) ^ 2 / (selectedObject.m_semiminorB * selectedObject.m_semiminorB)) < 1 Then
												hitObj = otherObj
												vecHitNormal = -vecNormal
												Return True
											End If
										Case ECollisionCheck.MESH
											' Casts a ray from the other object's predicted centre
											' toward the selected object's mesh. It counts as a
											' hit only if the mesh surface lies within the other
											' object's radius.
											If TraceRayFine(selectedObject, otherNextPos, selectedNextPos - otherNextPos, t_dist) = True Then
												If t_dist < otherObj.m_radius Then	'Within radius of entity
													distToObj = t_dist - otherObj.m_radius
													hitObj = otherObj
													vecHitNormal = Vector3.Normalize(selectedObject.BoundingSphereCenter - hitObj.BoundingSphereCenter)
													Return True
												End If
											End If
										Case ECollisionCheck.AABB
											' Clamps the other object's current position, not its
											' predicted one, onto the selected object's predicted
											' box, axis by axis. With a box spanning x 0 to 2 and
											' a sphere at x = 3, the closest x is 2, 1 unit away.
											Dim bbmin As Vector3 = selectedObject.m_bbMin + selectedNextPos
											Dim bbmax As Vector3 = selectedObject.m_bbMax + selectedNextPos
											Dim closestP As New Vector3(0, 0, 0)
											Dim spherePos As Vector3 = otherObj.m_Position
											If spherePos.X < bbmin.X Then
												closestP.X = bbmin.X
											ElseIf spherePos.X > bbmax.X Then
												closestP.X = bbmax.X
											Else
												closestP.X = spherePos.X
											End If
											If spherePos.Y < bbmin.Y Then
												closestP.Y = bbmin.Y
											ElseIf spherePos.Y > bbmax.Y Then
												closestP.Y = bbmax.Y
											Else
												closestP.Y = spherePos.Y
											End If
											If spherePos.Z < bbmin.Z Then
												closestP.Z = bbmin.Z
											ElseIf spherePos.Z > bbmax.Z Then
												closestP.Z = bbmax.Z
											Else
												closestP.Z = spherePos.Z
											End If
											If Math.Abs(Vector3.Length(closestP - spherePos)) < otherObj.m_radius Then
												vecHitPoint = closestP
												hitObj = otherObj
												vecHitNormal = Vector3.Normalize(selectedObject.m_Position - hitObj.m_Position)
												Return True
											End If
									End Select
								Case ECollisionCheck.MESH
									Select Case selectedObject.m_collisionCheckType
										Case ECollisionCheck.SPHERE, ECollisionCheck.ELLIPSE, ECollisionCheck.MESH
											' The same mesh ray test with the roles swapped: the
											' ray runs from the selected object into the other's
											' mesh and is compared with the selected object's
											' radius.
											If TraceRayFine(otherObj, selectedNextPos, otherNextPos - selectedNextPos, t_dist) = True Then
												If t_dist < selectedObject.m_radius Then	'Within radius of entity
													distToObj = t_dist - selectedObject.m_radius
													hitObj = otherObj
													vecHitNormal = Vector3.Normalize(selectedObject.BoundingSphereCenter - hitObj.BoundingSphereCenter)
													Return True
												End If
											End If
										Case ECollisionCheck.AABB
											Dim bbmin As Vector3 = selectedNextPos + selectedObject.m_bbMin
											Dim bbmax As Vector3 = selectedNextPos + selectedObject.m_bbMax
											Dim bbmin2 As Vector3 = otherNextPos + otherObj.m_bbMin
											Dim bbmax2 As Vector3 = otherNextPos + otherObj.m_bbMax
											' Box overlap on all three axes at predicted
											' positions; the strict comparisons mean boxes that
											' only touch faces do not collide.
											If bbmin.X < bbmax2.X AndAlso bbmax.X > bbmin2.X AndAlso _
													bbmin.Y < bbmax2.Y AndAlso bbmax.Y > bbmin2.Y AndAlso _
													bbmin.Z < bbmax2.Z AndAlso bbmax.Z > bbmin2.Z Then
												hitObj = otherObj
												vecHitNormal = Vector3.Normalize(selectedObject.m_Position - hitObj.m_Position)
												Return True
											End If
									End Select
								Case ECollisionCheck.AABB
									Select Case selectedObject.m_collisionCheckType
										Case ECollisionCheck.SPHERE, ECollisionCheck.ELLIPSE
											Dim bbmin2 As Vector3 = otherObj.m_bbMin + otherNextPos
											Dim bbmax2 As Vector3 = otherObj.m_bbMax + otherNextPos
											Dim closestP As New Vector3(0, 0, 0)
											Dim spherePos As Vector3 = selectedNextPos
											' Only the Y and Z coordinates are clamped onto the
											' other object's predicted box.
											If spherePos.Y < bbmin2.Y Then
												closestP.Y = bbmin2.Y
											ElseIf spherePos.Y > bbmax2.Y Then
												closestP.Y = bbmax2.Y
											Else
												closestP.Y = spherePos.Y
											End If
											If spherePos.Z < bbmin2.Z Then
												closestP.Z = bbmin2.Z
											ElseIf spherePos.Z > bbmax2.Z Then
												closestP.Z = bbmax2.Z
											Else
												closestP.Z = spherePos.Z
											End If
											If selectedObject.m_collisionCheckType = ECollisionCheck.SPHERE Then	'Sphere to AABB
												If Math.Abs(Vector3.Length(closestP - spherePos)) < selectedObject.m_radius Then
													vecHitPoint = closestP
													hitObj = otherObj
													vecHitNormal = Vector3.Normalize(selectedObject.m_Position - hitObj.m_Position)
													Return True
												End If
											Else																					'Ellipse to AABB
												' Ellipse version of the same test, using the
												' semi-axes in the Y-Z plane.
												If ((closestP.Y - spherePos.Y) ^ 2 / (selectedObject.m_semimajorA * selectedObject.m_semimajorA)) + _
														((closestP.Z - spherePos.Z) ^ 2 / (selectedObject.m_semiminorB * selectedObject.m_semiminorB)) < 1 Then
													vecHitPoint = closestP
													hitObj = otherObj
													vecHitNormal = Vector3.Normalize(selectedObject.m_Position - hitObj.m_Position)
													Return True
												End If
											End If
										Case ECollisionCheck.AABB, ECollisionCheck.MESH
											Dim bbmin As Vector3 = selectedNextPos + selectedObject.m_bbMin
											Dim bbmax As Vector3 = selectedNextPos + selectedObject.m_bbMax
											Dim bbmin2 As Vector3 = otherNextPos + otherObj.m_bbMin
											Dim bbmax2 As Vector3 = otherNextPos + otherObj.m_bbMax
											' This box test compares only the Y and Z extents.
											If bbmin.Y < bbmax2.Y AndAlso bbmax.Y > bbmin2.Y AndAlso _
												bbmin.Z < bbmax2.Z AndAlso bbmax.Z > bbmin2.Z Then
												hitObj = otherObj
												vecHitNormal = Vector3.Normalize(selectedObject.m_Position - hitObj.m_Position)
												Return True
											End If
									End Select
								Case ECollisionCheck.BRUSH	'BSP (NOT AABB) collision detection between objects
									If TypeOf otherObj Is CBrushObject Then
										' Check for collision and return normal of the hit plane, and the hit location (on the plane)
										If CType(otherObj, CBrushObject).CheckCollision(selectedObject, vecHitPoint, vecHitNormal) Then
											hitObj = otherObj
											Return True
										End If
									End If
							End Select
						End If
					End If
				End If
			End If
		Next
		' No object overlapped.
		Return False
	End Function

	Private Function TraceRayFine(ByRef entity As CInteractingObject, ByVal rayStart As Vector3, ByVal rayDirection As Vector3, ByRef distance As Single) As Boolean

		' Checks the ray against the mesh. If we find an intersection then figure out the point exactly
		' where the intersection is found.
		distance = Single.MaxValue
		' On a miss, or when the entity has no mesh, the result is False and distance stays at
		' Single.MaxValue.
		Dim returnValue As Boolean = False

		If (Not entity.Mesh Is Nothing) Then
			' To check the mesh we need to transfer the vector into the local space of the entity
			' (as if the entity was at location 0,0,0 and hadn't been rotated or scaled), which makes
			' the calculation easy.
			' Note also we need to take into account the heading's rotation, so it is included here too.
			Dim worldToMeshMatrix As Matrix, intersectInfo As IntersectInformation
			' With row vectors this applies the rotation and then the translation; the inverse
			' maps world points into the mesh's local space. Both preserve length, so the
			' mesh-space distance equals the world distance.
			worldToMeshMatrix = Matrix.Invert(Matrix.RotationQuaternion(entity.HeadingQuaternion) * Matrix.Translation(entity.m_Position))
			Dim vecNewRayStart As Vector3, vecNewRayDir As Vector3
			vecNewRayStart = Vector3.TransformCoordinate(rayStart, worldToMeshMatrix)
			' TransformNormal ignores translation, so only the inverse rotation affects the
			' direction; it is renormalised afterwards to keep Intersect's distance in world
			' units.
			vecNewRayDir = Vector3.TransformNormal(Vector3.Normalize(rayDirection), worldToMeshMatrix)
			vecNewRayDir = Vector3.Normalize(vecNewRayDir)
			If entity.Mesh.Intersect( _
				vecNewRayStart, _
				vecNewRayDir, _
				intersectInfo) Then
				' The ray hit the mesh.
				distance = intersectInfo.Dist
				returnValue = True
			End If
		End If

		Return returnValue

	End Function

    Public Sub SpawnExplosion(ByVal attacker As CInteractingObject, ByVal location As Vector3, ByVal radius As Single, ByVal damageAmount As Integer)
        ' The sound plays before the allowExplosions check, so a disabled explosion is still
        ' heard.
        g_SoundManager.PlayStaticSound("snd_explode" & My.Globals.Random(1, 3), 10, False, 0)
        If CBaseGame.m_allowExplosions = False Then Return
        Dim interactingObj As CInteractingObject
        ' Iterates over a snapshot of the keys, so the loop holds even if applying damage changes
        ' the set.
        For Each index As Integer In m_ActiveObjects.Keys.ToArray
            Dim obj As CBaseObject = m_ActiveObjects(index)
            If TypeOf obj Is CInteractingObject AndAlso Not obj Is attacker Then
                interactingObj = CType(obj, CInteractingObject)
                If Vector3.Length(interactingObj.m_Position - location) < radius Then	'Within concussive blast
                    ' The push has a fixed size regardless of distance: objects 10 or 90 units
                    ' from the blast both gain 150 units of velocity outward.
                    interactingObj.m_velocity += 150 * Vector3.Normalize(interactingObj.m_Position - location)
                    interactingObj.TakeDamage(attacker, EDamageType.DAMAGE_CONCUSSION, damageAmount)
                End If
            End If
        Next
        'Apply force to player
        If Not attacker Is g_player Then
            ' The player is handled separately, with a larger push of 250, and is skipped when the
            ' player caused the explosion.
            If Vector3.Length(g_player.m_Position - location) < radius Then	'Within concussive blast
                g_player.m_velocity += 250 * Vector3.Normalize(g_player.m_Position - location)
                g_player.TakeDamage(attacker, EDamageType.DAMAGE_CONCUSSION, damageAmount)
            End If
        End If
    End Sub

    Public Sub SpawnObject(ByVal objectClass As String, ByVal location As Vector3)
        Dim selectedObject As CInteractingObject = Nothing
        Dim vecHitNormal As Vector3, vecHitPoint As Vector3
        ' Each name is its class name without the leading C; classes with kinds get their first.
        Select Case objectClass.ToLower
            Case "acetylenetank"
                ' The tank has no constructor that loads its models and sizes it, so it is done here.
                CAcetyleneTank.Precache()
                selectedObject = New CAcetyleneTank()
                selectedObject.SetScalingMatrix(1, 1, 1, selectedObject.Model)
            Case "barrel"
                selectedObject = New CBarrel(CBarrel.EBarrelType.Plain)
            Case "breenbust"
                selectedObject = New CBreenBust()
            Case "citizen"
                selectedObject = New CCitizen(ECitizenBody.Female1, location)
            Case "crate"
                selectedObject = New CCrate(CCrate.ECrateType.basic)
            Case "headcrab"
                selectedObject = New CHeadCrab(CHeadCrab.EHeadCrabType.Classic)
            Case "healthkit"
                selectedObject = New CHealthKit()
            Case "itemcrate"
                selectedObject = New CItemCrate()
            Case "mole"
                selectedObject = New CMole()
            Case "powerup"
                selectedObject = New CPowerUp(EPowerUpType.TimeBonus)
            Case "propdoorrotating"
                selectedObject = New CPropDoorRotating(g_config.GetModelPath("mdl_door"))
            Case "rollermine"
                selectedObject = New CRollerMine()
            Case "toilet"
                selectedObject = New CToilet()
            Case "watermelon"
                selectedObject = New CWatermelon()
        End Select
        If Not selectedObject Is Nothing Then
            selectedObject.m_Position = location

            'Check entity intersection
            Dim blockingObj As CInteractingObject = Nothing
            ' The new object is not yet in the dictionary, so it cannot match itself; the test
            ' uses its predicted position from its current velocity.
            If CheckCollisions(selectedObject, blockingObj, vecHitNormal, vecHitPoint) Then
                g_Console.AddMessage(objectClass & " would intersect another object", EConsoleMessageType.Warning)
            ElseIf g_world.IsSpawnPointInBrush(location) OrElse g_world.CheckCollisions(selectedObject, vecHitNormal, vecHitPoint) Then
                g_Console.AddMessage(objectClass & " would intersect world", EConsoleMessageType.Warning)
            Else                    'AOK! Add object to manager. And spawn
                ' The object is stored before Spawn runs.
                g_ObjectManager.AddObject(selectedObject)
                selectedObject.Spawn()
            End If
        Else
            g_Console.AddMessage("Unable to spawn objects of: " & objectClass, EConsoleMessageType.Warning)
        End If
    End Sub

	''' <summary>
	''' Releases every render object's device resources and empties the manager. Resetting the
	''' counter means handles start again at 1, so handles kept from before may later point to new
	''' objects.
	''' </summary>
	Friend Sub PurgeAllObjects()
		Dim renderObj As CRenderObject
		For Each obj As CBaseObject In m_ActiveObjects.Values
			If TypeOf obj Is CRenderObject Then
				renderObj = CType(obj, CRenderObject)
				renderObj.OnLostDevice()
				renderObj.OnDestroyDevice()
			End If
		Next
		m_ActiveObjects.Clear()
		m_deadKeys.Clear()
		m_lastHandle = 0
	End Sub

	''' <summary>
	''' Removes only objects marked for removal on restart; the handle counter is kept, so surviving
	''' objects keep their handles.
	''' </summary>
	Friend Sub PurgeTemporaryObjects()
		Dim index As Integer, allKeys() As Integer = m_ActiveObjects.Keys.ToArray
		m_deadKeys.Clear()
		For Each index In allKeys
			Dim obj As CBaseObject = m_ActiveObjects(index)
			If obj.m_removeOnRestart Then
				m_deadKeys.Add(index)
			End If
		Next
		RemoveDeadObjects()
	End Sub

	''' <summary>
	''' Every object whose name matches gets the input, not only the first match.
	''' </summary>
	Friend Sub FireInputs(ByVal entityName As String, ByVal entityInput As String, ByVal parameter As String)
		Dim index As Integer, allKeys() As Integer = m_ActiveObjects.Keys.ToArray
		For Each index In allKeys
			Dim obj As CBaseObject = m_ActiveObjects(index)
			If obj.m_Name = entityName Then
				obj.ProcessInput(entityInput, parameter)
			End If
		Next
	End Sub

	''' <summary>
	''' Does nothing when no game is active.
	''' </summary>
	Friend Sub IncrementTime(ByVal time As Integer)
		If Not g_BaseForm.m_activeGame Is Nothing Then
			g_BaseForm.m_activeGame.IncrementTime(time)
		End If
	End Sub

	Friend Sub TryRandomDialogue()
		Dim index As Integer, allKeys() As Integer = m_ActiveObjects.Keys.ToArray
		For Each index In allKeys
			Dim obj As CBaseObject = m_ActiveObjects(index)
			' TypeOf also matches subclasses of CPeanutGallery.
			If TypeOf obj Is CPeanutGallery Then
				DirectCast(obj, CPeanutGallery).TryRandomDialogue()
			End If
		Next
	End Sub

#Region "Private Functions"
	''' <summary>
	''' Each queued handle must still be present, because the lookup runs before the removal. The
	''' list is not cleared here; callers clear it before filling it.
	''' </summary>
	Private Sub RemoveDeadObjects()
		If m_deadKeys.Count > 0 Then
			For Each index As Integer In m_deadKeys
				Dim obj As CBaseObject = m_ActiveObjects(index)
				m_ActiveObjects.Remove(index)
				If TypeOf obj Is CRenderObject Then
					Dim renderObj As CRenderObject = CType(obj, CRenderObject)
					renderObj.OnLostDevice()
					renderObj.OnDestroyDevice()
				End If
			Next
		End If
	End Sub
#End Region

End Class
