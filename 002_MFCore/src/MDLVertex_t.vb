' Holds one model vertex: up to three bone indices with weights, a bone count, position, normal
' and texture coordinates.
Imports Microsoft.DirectX

Public Structure MDLVertex_t
    Public weight0 As Single
    Public weight1 As Single
    Public weight2 As Single
    Public bone0 As Byte
    Public bone1 As Byte
    Public bone2 As Byte
    Public numBones As Byte
    Public position As Vector3
    Public normal As Vector3
    Public texCoords As Vector2
End Structure
