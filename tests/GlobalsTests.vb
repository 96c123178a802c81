''' <summary>
''' The program's Random, and the on-screen display's layout files as the games use them.
''' </summary>
Public Class GlobalsTests

    <Fact>
    Public Sub RandomGivesEveryNumberFromMinToMaxAndNoOther()
        Dim seen As New HashSet(Of Integer)
        For i As Integer = 1 To 3000
            Dim r As Integer = G.Random(1, 3)
            Assert.InRange(r, 1, 3)
            seen.Add(r)
        Next
        Assert.Equal(3, seen.Count)
        Assert.Equal(7, G.Random(7, 7))
    End Sub

    ''' <summary>
    ''' A layout gives a game the controls it writes to, each keeping its own range, and a control
    ''' the layout leaves out reads 0. After Dispose the manager takes the next game's layout.
    ''' </summary>
    <Fact>
    Public Sub LayoutsGiveEachGameItsControls()
        MFCore.Globals.g_InstallDirectory = ProgramFolder

        Dim console As New CConsole
        G.g_Console = console
        Using form As New Form
            form.ClientSize = New Size(640, 480)
            G.g_Device = New Device(0, DeviceType.Hardware, form, CreateFlags.SoftwareVertexProcessing, New PresentParameters())
            Dim gui As New CGUIManager

            gui.Initialize("cratetris.xml", False)
            gui(EControlName.Score) = 42
            gui.Item(EControlName.Ammo) = 1234
            gui(EControlName.Timer) = 30
            Assert.Equal(42, gui(EControlName.Score))
            Assert.Equal(999, gui(EControlName.Ammo))
            Assert.Equal(0, gui(EControlName.Timer))
            gui.Render(G.g_Device)

            gui.Dispose()
            gui.Initialize("snake.xml", False)
            gui(EControlName.Timer) = 4000
            gui(EControlName.Ammo) = 5
            Assert.Equal(3599, gui(EControlName.Timer))
            Assert.Equal(0, gui(EControlName.Ammo))
            Assert.Equal(0, gui(EControlName.Score))
            gui.Render(G.g_Device)

            ' The first Render, before any value has changed, fills the buffer with the quads.
            For Each layout As String In {"memory.xml", "invaders.xml", "whack.xml", "breakout.xml"}
                gui.Dispose()
                gui.Initialize(layout, False)
                gui.Render(G.g_Device)
                Dim firstQuad As CQuad = CType(FieldOf(GetType(CGUIManager), "m_quads").GetValue(gui), List(Of CQuad))(0)
                Dim buffer As VertexBuffer = CType(FieldOf(GetType(CGUIManager), "m_vb").GetValue(gui), VertexBuffer)
                Assert.Equal(firstQuad.Vertices(0), buffer.Lock(0, 0, LockFlags.None).Read(GetType(CustomVertex.TransformedColoredTextured)))
                buffer.Unlock()
            Next
            gui.Dispose()
        End Using

        Assert.DoesNotContain("Error", console.RichTextBox1.Text)
    End Sub

End Class
