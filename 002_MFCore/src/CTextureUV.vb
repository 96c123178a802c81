' Holds a texture axis and offset, and shifts that offset when geometry moves so the texture keeps
' its place. Move projects the move vector onto the axis, divides by scale, subtracts the result
' from the offset, then wraps it.
Imports Microsoft.DirectX
Partial Public Class CTextureUV
    Public m_axis As Vector3
    Public m_offset As Single

    Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal offset As Single)
        m_axis = New Vector3(x, y, z)
        m_offset = offset
    End Sub

    Public Function f_Clone() As CTextureUV
        Return New CTextureUV(m_axis.X, m_axis.Y, m_axis.Z, m_offset)
    End Function

    Public Property Direction() As Vector3
        Get
            Return m_axis
        End Get
        Set(ByVal Value As Vector3)
            m_axis.X = Value.X
            m_axis.Y = Value.Y
            m_axis.Z = Value.Z
        End Set
    End Property

    Public ReadOnly Property AsString() As String
        Get
            Return UTILITY.FormattedString(m_axis.X, 6) & " " & UTILITY.FormattedString(m_axis.Y, 6) & " " & _
                   UTILITY.FormattedString(m_axis.Z, 6) & " " & UTILITY.FormattedString(m_offset, 3)
        End Get
    End Property
   

    Public Sub Move(vec As Vector3, texSize As Integer, scale As Single)
        ' Apply scaling to project the move vector onto texture direction.
        Dim distanceAlongAxis As Single
        ' Example: axis (1,0,0), vec (64,0,0), scale 0.5 and offset 0 give -128, which the loop
        ' below wraps to 0 when texSize is 128.
        distanceAlongAxis = vec.X * m_axis.X + vec.Y * m_axis.Y + vec.Z * m_axis.Z
        m_offset -= distanceAlongAxis / scale


        ' Keeps the offset strictly between -texSize and texSize; texSize must be positive, since
        ' with 0 this loop never ends once the offset is 0 or below.
        While m_offset <= -texSize
            m_offset += texSize
        End While
        While m_offset >= texSize
            m_offset -= texSize
        End While

    End Sub


End Class
