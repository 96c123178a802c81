''' <summary>
''' Hands out burst directions for scattering fragments, taking them in turn from a fixed table of
''' twelve unit vectors. GetNextVectorNoNegZ walks the same sequence but folds each result into the
''' upper half, so its directions never point downward.
''' </summary>
Public Class CBurstVector

    ' Methods
    Public Shared Function GetNextVector() As Microsoft.DirectX.Vector3
        CBurstVector.m_lastVectorIndex += 1
        ' Wraps at m_vectorCount, so twelve calls visit every table entry once.
        If (CBurstVector.m_lastVectorIndex > (CBurstVector.m_vectorCount - 1)) Then
            CBurstVector.m_lastVectorIndex = 0
        End If
        Return CBurstVector.burstVectors(CBurstVector.m_lastVectorIndex)
    End Function

    Public Shared Function GetNextVectorNoNegZ() As Microsoft.DirectX.Vector3
        CBurstVector.m_lastVectorIndex += 1
        If (CBurstVector.m_lastVectorIndex > (CBurstVector.m_vectorCount - 1)) Then
            CBurstVector.m_lastVectorIndex = 0
        End If
        Dim result As Microsoft.DirectX.Vector3 = CBurstVector.burstVectors(CBurstVector.m_lastVectorIndex)
        ' A negative Z is mirrored. A zero Z becomes 1 and the vector is renormalized, so (0.5257,
        ' -0.8506, 0) becomes about (0.372, -0.601, 0.707). A positive Z passes through unchanged.
        If (result.Z < 0) Then
            result.Z = -result.Z
        ElseIf (result.Z = 0) Then
            result.Z = 1
            result = Microsoft.DirectX.Vector3.Normalize(result)
        End If
        Return result
    End Function


    ''' <summary>
    ''' Both getters share this counter, so a call to either one advances the same sequence. The
    ''' first call returns index 1, and indices wrap from m_vectorCount - 1 to 0, so m_vectorCount
    ''' must not exceed burstVectors.Length.
    ''' </summary>
    Public Shared m_lastVectorIndex As Integer
    Public Shared m_vectorCount As Integer = 12
    ''' <summary>
    ''' Every entry has unit length (0.8506² + 0.5257² ≈ 1), so callers scale it straight to a
    ''' speed.
    ''' </summary>
    Public Shared burstVectors() As Microsoft.DirectX.Vector3 = New Microsoft.DirectX.Vector3() {New Microsoft.DirectX.Vector3(0.8506!, 0!, -0.5257!), New Microsoft.DirectX.Vector3(-0.8506!, 0!, -0.5257!), New Microsoft.DirectX.Vector3(0.5257!, -0.8506!, 0!), New Microsoft.DirectX.Vector3(-0.5257!, 0.8506!, 0!), New Microsoft.DirectX.Vector3(0!, -0.5257!, 0.8506!), New Microsoft.DirectX.Vector3(0!, 0.5257!, 0.8506!), New Microsoft.DirectX.Vector3(0.8506!, 0!, 0.5257!), New Microsoft.DirectX.Vector3(-0.8506!, 0!, 0.5257!), New Microsoft.DirectX.Vector3(-0.5257!, -0.8506!, 0!), New Microsoft.DirectX.Vector3(0.5257!, 0.8506!, 0!), New Microsoft.DirectX.Vector3(0!, 0.5257!, -0.8506!), New Microsoft.DirectX.Vector3(0!, -0.5257!, -0.8506!)}
End Class
