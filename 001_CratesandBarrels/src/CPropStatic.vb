' Places a static model in the world. The constructor loads the named model into a dictionary
' shared by every instance and keyed by name, and later props with the same name reuse that entry.
' Spawn sets the model rotation from the Z angle, and Render builds the world matrix and draws the
' shared model. A blank name or a reported load error flags the prop for removal.
Imports MFCore
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class CPropStatic
    Inherits CRenderObject
    ''' <summary>
    ''' Because of the ContainsKey check, a model name is added to this cache at most once per run.
    ''' </summary>
    Private Shared m_models As New Dictionary(Of String, CModel)
    Sub New(ByVal modelName As String)

        If modelName = "" Then m_BRemoveMe = True : Exit Sub
        If Not m_models.ContainsKey(modelName) Then
            Dim mdl As CModel
            Dim err As String = ""
            mdl = CMediaLibrary.CreateNewModelByName(modelName, 0, g_Device, err)
            If err <> "" Then
                g_Console.AddMessage("prop_static: " & err, EConsoleMessageType.Warning)
                m_BRemoveMe = True
                Exit Sub
            End If

            If (mdl IsNot Nothing) Then
                m_models.Add(modelName, mdl)
                m_radius = mdl.m_boundingRadius
                m_modelName = modelName
            End If
        Else
            m_radius = m_models.Item(modelName).m_boundingRadius
            m_modelName = modelName
        End If
    End Sub

    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)

    End Sub

    Public Overrides Sub OnDestroyDevice()

    End Sub

    Public Overrides Sub OnLostDevice()

    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)

    End Sub

    Public Overrides Sub Render(ByRef device As Direct3D.Device)
        device.Transform.World = ScalingMatrix * ModelRotationMatrix * Matrix.RotationQuaternion(HeadingQuaternion) * Matrix.Translation(m_Position)
        m_models.Item(m_modelName).Render(device, True)

    End Sub

    Friend Overrides Sub Spawn()
        SetModelRotationMatrix(Matrix.RotationZ(m_angles.Z))
    End Sub
End Class
