' Defines a breakable bust prop whose one model and seven fragment models are shared by all
' instances and loaded once through Precache. Each frame OnFrameUpdate moves the bust and clears
' its collision-tested flag, and Render draws the shared model at its current transform. A
' collision, or damage that leaves Health at 0, reaches Destroyed. Destroyed flags the bust for
' removal, plays its break sound and hands one CGib per fragment model to the global object
' manager. Fall deaths throw the fragments upward; other deaths burst them outward on top of the
' bust's own velocity.
Imports MFCore

Public Class CBreenBust
    Inherits CInteractingObject

    Public Sub New()
        MyBase.New()
        m_bodyType = EBodyType.FRAGILE
        m_collisionCheckType = ECollisionCheck.SPHERE
        m_appearanceOnRadar = EAppearanceOnRadar.Reward

        ' The first bust built loads the models. If any fails, the bust removes itself at once.
        If (Not m_graphicsLoaded) Then
            Precache()
            If (Not m_graphicsLoaded) Then
                m_BRemoveMe = True
                Exit Sub
            End If
        End If
        ' Unit scale on each axis; this line is reached only when the models loaded, since a
        ' failed load exits above.
        SetScalingMatrix(1.0F, 1.0F, 1.0F, m_model)
    End Sub

    ' Methods
    Shared Sub Precache()
        ' Runs only while m_model is unset, so later calls reload nothing and m_graphicsLoaded
        ' keeps its earlier result.
        If CBreenBust.m_model Is Nothing Then
            Dim loadError As String = ""
            ' The flag is set first and cleared by any load below whose loadError comes back
            ' non-empty, so one bad model fails the whole set.
            CBreenBust.m_graphicsLoaded = True
            CBreenBust.m_model = CMediaLibrary.CreateNewModelByName(My.Globals.g_config.GetModelPath("mdl_breenbust"), ECullBackFaces.CULLBACKFACES, My.Globals.g_Device, loadError)
            If (loadError <> "") Then
                My.Globals.g_Console.AddMessage(("mdl_breenbust model: " + loadError), EConsoleMessageType.Error)
                CBreenBust.m_graphicsLoaded = False
            End If
            Dim i As Integer = 0
            ' Seven fragment models fill m_gibModels indices 0 to 6 from names numbered 1 to 7;
            ' index 0, for example, reads mdl_breenbust_gibs1.
            Do While (i <= 6)
                CBreenBust.m_gibModels(i) = CMediaLibrary.CreateNewModelByName(My.Globals.g_config.GetModelPath(("mdl_breenbust_gibs" + CType((i + 1), String))), ECullBackFaces.CULLBACKFACES, My.Globals.g_Device, loadError)
                If (loadError <> "") Then
                    My.Globals.g_Console.AddMessage((("mdl_breenbust_gibs" + CType((i + 1), String)) + " model: " + loadError), EConsoleMessageType.Error)
                    CBreenBust.m_graphicsLoaded = False
                End If
                i = (i + 1)
            Loop
        End If
    End Sub

    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' Matrices apply left to right in Direct3D: scale, then the fixed model rotation, then the
        ' heading, then the move to m_Position.
        device.Transform.World = ((Me.ScalingMatrix * Me.ModelRotationMatrix) * Microsoft.DirectX.Matrix.RotationQuaternion(Me.HeadingQuaternion) * Microsoft.DirectX.Matrix.Translation(Me.m_Position))
        CBreenBust.m_model.Render(device, True)
    End Sub


    Public Overrides Sub OnFrameUpdate()
        Me.UpdateHeading()
        Me.UpdatePosition()
        Me.m_collisionTested = False
    End Sub


    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub

    Public Overrides Sub OnDestroyDevice()
    End Sub

    Public Overrides Sub OnLostDevice()
    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub


    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        Me.IncrementHealth(-damageAmount)
        ' Destroys only when Health reads exactly 0 after the decrement, as when health 10 takes
        ' 10 damage; any other result returns False.
        If (Me.Health = 0) Then
            Me.Destroyed(attacker, damageType)
            Return True
        End If
        Return False
    End Function

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Microsoft.DirectX.Vector3, ByVal vecHitPoint As Microsoft.DirectX.Vector3, ByVal objectType As ECollidedObjectType)
        ' Any contact shatters the bust and passes the struck object as attacker. Because the type
        ' is not DAMAGE_FALL, the fragments take the outward burst.
        Me.Destroyed(victim, EDamageType.DAMAGE_COLLISION)
    End Sub

    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        ' Health and the removal flag are set first, so the bust is already marked for removal
        ' when its fragments are added.
        Me.Health = 0
        Me.m_BRemoveMe = True
        Me.DeathSound()
        Dim spinSpeed As Single
        If (damageType = EDamageType.DAMAGE_FALL) Then
            Dim i As Integer = 0
            Do While (i <= 6)
                ' Rnd gives components in [0, 1), so every spin axis points into the positive
                ' octant. Spin speed is Random(75, 250) / 100, so 75 gives 0.75.
                Dim spinAxis As Microsoft.DirectX.Vector3 = Microsoft.DirectX.Vector3.Normalize(New Microsoft.DirectX.Vector3(Rnd, Rnd, Rnd))
                spinSpeed = (CType(My.Globals.Random(75, 250), Single) / 100)
                ' Fall deaths scale a burst direction whose Z is never negative by 300 to 600,
                ' which throws fragments level or upward and ignores the bust's velocity.
                Dim initialVelocity As Microsoft.DirectX.Vector3 = (CBurstVector.GetNextVectorNoNegZ * CType(My.Globals.Random(300, 600), Single))
                Dim fallGib As New CGib(CBreenBust.m_gibModels(i), Me.m_Position, initialVelocity, spinAxis, spinSpeed)
                fallGib.SetScalingMatrix(Me.ScalingMatrix)
                My.Globals.g_ObjectManager.AddObject(fallGib)
                i = (i + 1)
            Loop
        Else
            Dim j As Integer = 0
            Do While (j <= 6)
                Dim spinAxis As Microsoft.DirectX.Vector3 = Microsoft.DirectX.Vector3.Normalize(New Microsoft.DirectX.Vector3(Rnd, Rnd, Rnd))
                spinSpeed = (CType(My.Globals.Random(75, 250), Single) / 100)
                ' Other deaths add 150 to 300 times a unit burst direction to the bust's own
                ' velocity, so the fragments carry its motion.
                Dim directionVector As Microsoft.DirectX.Vector3 = (CBurstVector.GetNextVector * CType(My.Globals.Random(150, 300), Single))
                Dim gib As New CGib(CBreenBust.m_gibModels(j), Me.m_Position, (Me.m_velocity + directionVector), spinAxis, spinSpeed)
                gib.SetScalingMatrix(Me.ScalingMatrix)
                My.Globals.g_ObjectManager.AddObject(gib)
                j = (j + 1)
            Loop
        End If
    End Sub

    Friend Overrides Sub DeathSound()
        My.Globals.g_SoundManager.PlayStaticSound("snd_breenbust_break", 10, False, 0)
    End Sub


    ' Properties
    Public Overrides ReadOnly Property Model() As MFCore.CModel
        Get
            Return CBreenBust.m_model
        End Get
    End Property


    ' Fields
    Private Shared m_gibModels(6) As CModel
    ''' <summary>
    ''' Starts False, so the first constructor call triggers Precache.
    ''' </summary>
    Private Shared m_graphicsLoaded As Boolean = False
    Private Shared m_model As MFCore.CModel
End Class
