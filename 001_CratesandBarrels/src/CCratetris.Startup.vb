Partial Friend Class CCratetris

    ''' <summary>
    ''' Loads the level and the shared crate model, makes the first piece at the spawn point and the
    ''' preview piece at the side, and points the orthographic camera along -X at the board.
    ''' </summary>
    Friend Overrides Function Startup(ByRef sError As String) As Boolean
        g_world = New CWorld()
        If g_world.LoadMap(Me.m_fullLevelPath, sError) = False Then Return False

        ' The one crate that Render moves to every settled cell. Its constructor loads the crate
        ' and gib models and flags itself for removal when they are missing.
        Me.m_crate = New CCrate(CCrate.ECrateType.basic)
        If Me.m_crate.m_BRemoveMe = True Then
            sError = "Cratetris: the crate model did not load."
            Return False
        End If

        Me.m_rowTally = New Dictionary(Of Integer, Integer)

        ' The same spawn point and preview spot that AddActiveTetradToMatrix uses.
        Me.m_activeTetrad = New CTetrad(New Vector3(0, (-Me.m_spacing) / 2, 10 * Me.m_spacing - (Me.m_spacing / 2)))
        Me.m_nextTetrad = New CTetrad(New Vector3(0, -620, 170))
        Me.m_nextTetrad.m_rotationSpeed = 0.5F

        ' The camera looks along -X at the middle of the board with +Z up, so +Y is to the right.
        Me.m_cameraPosition = New Vector3(1000, 0, 0)
        Me.m_ViewMatrix = Matrix.LookAtRH(Me.m_cameraPosition, New Vector3(0, 0, 0), New Vector3(0, 0, 1))
        Me.OnResetDevice(g_Device)
        BuildCameraFrustum(Me.m_ViewMatrix, Me.m_mainViewProjection)

        g_GUIManager(EControlName.Ammo) = 0

        ' The gallery voices the player's cleared lines.
        g_ObjectManager.AddObject(New CPeanutGallery(False))

        Return True
    End Function

End Class
