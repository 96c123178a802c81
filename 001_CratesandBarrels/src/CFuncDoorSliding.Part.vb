Partial Public Class CFuncDoorSliding

    ''' <summary>
    ''' The door's brushes, bounds and position come from its map entity (CBrushObject).
    ''' </summary>
    Public Sub New(ByVal mapEnt As MFCore.CMapEntity)
        MyBase.New(mapEnt)
    End Sub

End Class
