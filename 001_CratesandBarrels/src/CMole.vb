' Defines a mole target that picks a random character body when created and gives the two soldier
' bodies more health. It can only be destroyed by a single blow at least as large as that health.
' All moles share one array of models, loaded once by Precache, which the constructor calls when
' needed; the Model property and Render index that array by the mole's body. A hit arrives through
' IHitSomething, which passes the hammer's mass to TakeDamage. TakeDamage calls Destroyed, which
' plays a cry for the body and adds or subtracts score depending on IsBadGuy.
Imports MFCore
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class CMole
    Inherits CInteractingObject

    Private Enum EMoleBody
        Female
        Male
        CombinePolice
        Alyx
        Breen
        Eli
        Gman
        Kleiner
        Monk
        Zombie
        Stalker
        CombineSoldier
        CombineSuperSoldier
    End Enum

    ''' <summary>
    ''' Shared across moles so each new mole can avoid the previous one's body; because it starts at
    ''' Alyx, the first mole is never Alyx.
    ''' </summary>
    Private Shared m_lastMoleBody As EMoleBody = EMoleBody.Alyx
    ''' <summary>
    ''' One slot for each EMoleBody value, indexes 0 through 12, filled by Precache and shared by
    ''' every instance.
    ''' </summary>
    Private Shared m_models(EMoleBody.CombineSuperSoldier) As CModel
    ''' <summary>
    ''' Set True only by a Precache run in which no model load reported an error.
    ''' </summary>
    Private Shared m_graphicsLoaded As Boolean = False
    Private m_moleBody As EMoleBody
    Public m_hoverEndTime As Single
    Public m_spawnPoint As CSpawnPoint
    Public m_citizenStatus As EMoleStatus = EMoleStatus.MovingUp
    Public m_status As EMoleStatus

    Public Overrides ReadOnly Property Model() As CModel
        Get
            Model = m_models(m_moleBody)
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        ' Takes the velocity's current length as the speed the object aims for.
        m_idealSpeed = Speed
        m_bodyType = EBodyType.TOUGH
        Health = g_config.GetSkillSetting("sk_watermelon_health")
        m_appearanceOnRadar = EAppearanceOnRadar.Reward
        m_collisionCheckType = ECollisionCheck.AABB

        Dim newBody As EMoleBody
        ' Draws again until the body differs from the last one, so two consecutive moles never
        ' share a body, though a body can come back after a different one.
        While True
            'need to make sure we don't get the same one twice in a row
            newBody = Random(0, EMoleBody.CombineSuperSoldier)
            If newBody <> m_lastMoleBody Then Exit While
        End While

        m_lastMoleBody = newBody
        m_moleBody = newBody
        m_status = EMoleStatus.MovingUp
        ' Soldiers stand only a hammer that does three, super soldiers five times the damage of the
        ' smallest.
        Select Case m_moleBody
            Case EMoleBody.CombineSoldier
                Health = 3 * Health
            Case EMoleBody.CombineSuperSoldier
                Health = 5 * Health
        End Select

        ' Precache returns at once when slot 0 already holds a model, so a load that failed
        ' earlier is not retried here. The mole then flags itself for removal and returns before
        ' its transforms and think time are set.
        If m_graphicsLoaded = False Then
            Precache()
            If m_graphicsLoaded = False Then
                'Must not have loaded when we precached
                m_BRemoveMe = True
                Exit Sub
            End If
        End If
        ' Scale and the quarter turn about Z are set with slot 0's model for every body; Render
        ' folds both into the world transform.
        SetScalingMatrix(1, 1, 1, m_models(0))
        SetModelRotationMatrix(Matrix.RotationZ(Math.PI / 2), m_models(0))
        m_removeOnRestart = True
        Me.SetNextThink(1)
    End Sub

    ''' <summary>
    ''' Seven bodies count as villains. Female, Male, Alyx, Eli, Kleiner and Monk fall through to
    ''' False and cost points when hit.
    ''' </summary>
    Public Function IsBadGuy() As Boolean
        Select Case m_moleBody
            Case EMoleBody.CombinePolice, EMoleBody.Breen, EMoleBody.Gman, _
                EMoleBody.Zombie, EMoleBody.Stalker, EMoleBody.CombineSoldier, _
                EMoleBody.CombineSuperSoldier
                Return True
        End Select
        Return False
    End Function

    Public Shared Sub Precache()
        If m_models(0) IsNot Nothing Then Exit Sub 'Already precached

        ' A failed load leaves error text in msg. Any single failure clears m_graphicsLoaded, but
        ' the remaining models are still loaded.
        Dim msg As String = ""
        m_graphicsLoaded = True
        m_models(EMoleBody.Female) = CMediaLibrary.CreateNewModelByName("models/humans/group01/female_01.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Female model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        ' Repaints the loading bar after each model so the loading screen updates during the long
        ' sequence.
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.Male) = CMediaLibrary.CreateNewModelByName("models/humans/group01/male_01.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Male model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.CombinePolice) = CMediaLibrary.CreateNewModelByName("models/police.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Combine Police model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.Alyx) = CMediaLibrary.CreateNewModelByName("models/alyx.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Alyx model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.Breen) = CMediaLibrary.CreateNewModelByName("models/breen.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Breen model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.Eli) = CMediaLibrary.CreateNewModelByName("models/eli.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Eli model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.Gman) = CMediaLibrary.CreateNewModelByName("models/gman.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Gman model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.Kleiner) = CMediaLibrary.CreateNewModelByName("models/kleiner.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Kleiner model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.Monk) = CMediaLibrary.CreateNewModelByName("models/monk.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Monk model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.Zombie) = CMediaLibrary.CreateNewModelByName("models/zombie/classic.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Zombie model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.Stalker) = CMediaLibrary.CreateNewModelByName("models/stalker.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Stalker model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.CombineSoldier) = CMediaLibrary.CreateNewModelByName("models/combine_soldier.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Combine Soldier model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
        m_models(EMoleBody.CombineSuperSoldier) = CMediaLibrary.CreateNewModelByName("models/combine_super_soldier.mdl", ECullBackFaces.CANCOLLIDE, g_Device, msg)
        If msg <> "" Then
            g_Console.AddMessage("Combine Super Soldier model: " & msg, EConsoleMessageType.Error)
            m_graphicsLoaded = False
        End If
        g_BaseForm.ProgressBar_Loading.Refresh()
    End Sub
    ''' <summary>
    ''' A hit mole cries out and is gone: a villain scores, a friend costs as much.
    ''' </summary>
    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        ' The mole is marked dead and flagged for removal before the cry and the score change.
        Health = 0
        m_BRemoveMe = True
        DeathSound()
        ' With sk_watermelon_score at 5, a villain adds 5 and a friend adds -5; CInt rounds the
        ' setting first.
        If IsBadGuy() Then
            g_BaseForm.m_activeGame.IncrementScore(CInt(g_config.GetSkillSetting("sk_watermelon_score")))
        Else
            g_BaseForm.m_activeGame.IncrementScore(-CInt(g_config.GetSkillSetting("sk_watermelon_score")))
        End If
    End Sub
    ''' <summary>
    ''' A hammer landing on the mole deals its mass as damage and breaks.
    ''' </summary>
    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3, ByVal objectType As ECollidedObjectType)
        ' Only hits on interacting objects count. The victim is destroyed here even when its mass
        ' falls short of the mole's health.
        If objectType = ECollidedObjectType.INTERACTINGOBJECT Then
            TakeDamage(victim, EDamageType.DAMAGE_COLLISION, victim.m_mass)
            victim.Destroyed(Me, EDamageType.DAMAGE_COLLISION)
        End If
    End Sub
    ''' <summary>
    ''' Device events need no per-instance work, and the shared models in m_models are left as they
    ''' are.
    ''' </summary>
    Public Overrides Sub OnCreateDevice(ByRef device As Direct3D.Device)
    End Sub
    Public Overrides Sub OnDestroyDevice()
    End Sub
    Public Overrides Sub OnLostDevice()
    End Sub
    Public Overrides Sub OnResetDevice(ByRef device As Direct3D.Device)
    End Sub
    Public Overrides Sub Render(ByRef device As Direct3D.Device)
        ' Managed DirectX multiplies row vectors left to right, so the model is scaled, given its
        ' fixed rotation, turned to its heading, then moved to m_Position.
        device.Transform.World = ScalingMatrix * ModelRotationMatrix * Matrix.RotationQuaternion(HeadingQuaternion) * Matrix.Translation(m_Position)
        m_models(m_moleBody).Render(device)
    End Sub
    ''' <summary>
    ''' Only a blow of at least the mole's health counts; a smaller one leaves it unharmed.
    ''' </summary>
    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Insults never destroy. With Health 30, a 20-point blow returns False and Health stays
        ' 30, while a blow of 30 or more destroys the mole.
        If damageType <> EDamageType.DAMAGE_INSULT AndAlso damageAmount >= Health Then
            Destroyed(attacker, damageType)
            Return True
        End If
        Return False
    End Function
    Public Overrides Sub OnFrameUpdate()
        UpdateHeading()
        UpdatePosition()
        m_collisionTested = False
    End Sub

    Friend Overrides Sub DeathSound()
        ' Cue names get a random numbered suffix. Breen shares the male cries, police and both
        ' soldier bodies share one set, and Gman and Stalker always use suffix 1.
        Select Case m_moleBody
            Case EMoleBody.Female
                g_SoundManager.PlayStaticSound("snd_female_ouch" & Random(1, 2), 10)
            Case EMoleBody.Breen, EMoleBody.Male, EMoleBody.Eli
                g_SoundManager.PlayStaticSound("snd_male_ouch" & Random(1, 2), 10)
            Case EMoleBody.CombineSoldier, EMoleBody.CombinePolice, EMoleBody.CombineSuperSoldier
                g_SoundManager.PlayStaticSound("snd_metropolice_ouch" & Random(1, 3), 10)
            Case EMoleBody.Alyx
                g_SoundManager.PlayStaticSound("snd_alyx_ouch" & Random(1, 3), 10)
            Case EMoleBody.Gman
                g_SoundManager.PlayStaticSound("snd_gman_ouch1", 10)
            Case EMoleBody.Kleiner
                g_SoundManager.PlayStaticSound("snd_kleiner_ouch" & Random(1, 2), 10)
            Case EMoleBody.Monk
                g_SoundManager.PlayStaticSound("snd_monk_ouch" & Random(1, 3), 10)
            Case EMoleBody.Stalker
                g_SoundManager.PlayStaticSound("snd_stalker_ouch1", 10)
            Case EMoleBody.Zombie
                g_SoundManager.PlayStaticSound("snd_zombie_ouch" & Random(1, 3), 10)
        End Select
    End Sub
End Class
