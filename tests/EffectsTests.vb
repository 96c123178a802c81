''' <summary>
''' The line effects that objects spawn, drawn with the stand-in device.
''' </summary>
Public Class EffectsTests

    Public Sub New()
        SetUpGlobals()
    End Sub

    <Fact>
    Public Sub BeamsRunFromTheGunOrTheEyeAlongTheAim()
        Dim shooter As New CPlayer
        shooter.m_Position = New Vector3(100, 200, 50)
        shooter.m_Forward = New Vector3(1, 0, 0)
        ' The eye sits 30 above the position, so the two beams start from different points; the
        ' field belongs to CInteractingObject, so it is set through reflection.
        FieldOf(GetType(CInteractingObject), "m_eyePosition").SetValue(shooter, New Vector3(100, 200, 80))

        For Each beam As CVisualEffect In New CVisualEffect() {New CBeam(shooter, 1), New CEyeBeam(shooter, 1)}
            beam.Render(G.g_Device)
            Dim ray() As CustomVertex.PositionColored = CType(FieldOf(beam.GetType(), "m_ray").GetValue(beam), CustomVertex.PositionColored())
            ' Each ray ends 4000 along the forward (1, 0, 0) from its own first vertex, whichever
            ' start point that beam uses.
            Assert.Equal(ray(0).Position + New Vector3(4000, 0, 0), ray(1).Position)
        Next
    End Sub

End Class
