Imports SharpDX
Imports ZENLELIX.ZenvoTia.DX11.System

''' <summary>
''' The viewer program: its start, its keys and its mouse (jobs 1 to 5).
''' </summary>
Public Class ViewerTests

    <Fact>
    Public Sub ViewerOpensAndRendersUntilTheWindowCloses()
        Dim viewer As DX11.System.System = StartViewer()
        Dim graphics As DX11.Graphics.Graphics = viewer.Graphics
        Assert.True(viewer.MainForm.Visible)
        Assert.Equal(New Size(1024, 768), viewer.MainForm.ClientSize)
        Assert.Equal(New Vector3(0, 0, -10), graphics.Camera.GetPosition())
        Assert.Equal(-10.0F, graphics.Camera.PositionZG)
        Assert.Equal(1.0F, graphics.Camera.FocusZG)
        Assert.Equal(32.0F, graphics.Light.SpecularPower)
        Assert.NotNull(graphics.SpotLight)
        Assert.NotNull(graphics.LightShader)
        Assert.NotNull(graphics.SpotLightShader)
        Assert.NotNull(graphics.TextureShader)
        Assert.NotNull(graphics.ReflectionShader)
        Assert.NotNull(graphics.RenderTexture)
        Assert.Equal(6, graphics.FloorModel.IndexCount)
        Assert.NotNull(graphics.FloorModel.Texture.TextureResource)

        Dim swapChain As SharpDX.DXGI.SwapChain = graphics.D3D.SwapChain
        Assert.True(RunUntilClosed(viewer, Sub() viewer.MainForm.Close()))
        Assert.True(swapChain.PresentCount > 1)
        viewer.Shutdown()
    End Sub

    <Fact>
    Public Sub EscapeClosesTheViewer()
        Dim viewer As DX11.System.System = StartViewer()
        Dim form As Form = viewer.MainForm
        Assert.True(RunUntilClosed(viewer, Sub() PressKey(viewer, Keys.Escape)))
        Assert.True(form.IsDisposed)
        viewer.Shutdown()
    End Sub

    <Fact>
    Public Sub LKeyTogglesTheLightDialogThatChangesTheLight()
        Dim viewer As DX11.System.System = StartViewer()
        Assert.True(RunUntilClosed(viewer, Sub()
            Dim light As DX11.Graphics.Light = viewer.Graphics.Light
            PressKey(viewer, Keys.L)
            Dim dialog As LightForm = FieldOf(Of LightForm)(viewer, "m_LightForm")
            Assert.True(dialog.Visible)
            Assert.Equal(15, dialog.TrackBar2.Value)

            dialog.TrackBar2.Value = 60
            Raise(dialog.TrackBar2, "OnScroll", EventArgs.Empty)
            Assert.Equal(New Vector4(0.6F, 0.15F, 0.15F, 1.0F), light.AmbientColor)
            dialog.TrackBar10.Value = 25
            Raise(dialog.TrackBar10, "OnScroll", EventArgs.Empty)
            Assert.Equal(0.25F, light.DiffuseColor.X)
            dialog.TrackBar13.Value = 40
            Raise(dialog.TrackBar13, "OnScroll", EventArgs.Empty)
            Assert.Equal(0.4F, light.SpecularColor.Y)
            dialog.TrackBar7.Value = -50
            Raise(dialog.TrackBar7, "OnScroll", EventArgs.Empty)
            Assert.Equal(New Vector3(-0.5F, 0, 1), light.Direction)

            dialog.txtSpecularPower.Text = "12"
            Assert.Equal(12.0F, light.SpecularPower)
            Assert.Equal(12.0F, viewer.Graphics.SpotLight.SpecularPower)
            dialog.txtSpecularPower.Text = "abc"
            Assert.Equal("12", dialog.txtSpecularPower.Text)
            dialog.txtSpecularPower.Text = "-3"
            Assert.Equal(12.0F, light.SpecularPower)

            PressKey(viewer, Keys.L)
            Assert.True(dialog.IsDisposed)
            Assert.Null(FieldOf(Of LightForm)(viewer, "m_LightForm"))
            viewer.MainForm.Close()
        End Sub))
        viewer.Shutdown()
    End Sub

    <Fact>
    Public Sub TKeyTogglesTheTextureDialog()
        Dim viewer As DX11.System.System = StartViewer()
        Assert.True(RunUntilClosed(viewer, Sub()
            viewer.Graphics.DoNotShowTexture = True
            PressKey(viewer, Keys.T)
            Dim dialog As TextureForm = FieldOf(Of TextureForm)(viewer, "m_TextureForm")
            Assert.True(dialog.Visible)
            Assert.True(dialog.chkShowFloor.Checked)
            Assert.False(dialog.chkShowTexture.Checked)

            dialog.chkShowFloor.Checked = False
            Assert.True(viewer.Graphics.DoNotShowFloor)
            Assert.True(viewer.Graphics.Frame())
            dialog.chkShowTexture.Checked = True
            Assert.False(viewer.Graphics.DoNotShowTexture)

            PressKey(viewer, Keys.T)
            Assert.False(dialog.Visible)
            PressKey(viewer, Keys.T)
            Dim reopened As TextureForm = FieldOf(Of TextureForm)(viewer, "m_TextureForm")
            Assert.True(reopened.Visible)
            Assert.False(reopened.chkShowFloor.Checked)
            viewer.MainForm.Close()
        End Sub))
        viewer.Shutdown()
    End Sub

    <Fact>
    Public Sub MouseOrbitsPansWalksLiftsZoomsAndGoesHome()
        Dim viewer As DX11.System.System = StartViewer()
        Dim camera As DX11.Graphics.Camera = viewer.Graphics.Camera
        camera.SetPosition(10, 0, 5)
        camera.SetFocus(0, 0, 0)
        Dim distance As Single = (camera.GetPosition() - camera.GetFocus()).Length()

        ' Orbit: a plain drag keeps the focus and the distance and moves the camera.
        viewer.FormMouseDown(Nothing, Mouse(MouseButtons.None, 100, 100))
        viewer.FormMouseMove(Nothing, Mouse(MouseButtons.None, 300, 150))
        viewer.FormMouseUp(Nothing, Mouse(MouseButtons.None, 300, 150))
        Assert.Equal(distance, (camera.GetPosition() - camera.GetFocus()).Length(), 3)
        Assert.Equal(Vector3.Zero, camera.GetFocus())
        Assert.NotEqual(10.0F, camera.PositionX)

        ' Lift: a right drag upwards raises camera and focus along Z by WalkStep a pixel.
        viewer.SetWalkStep(0.5)
        Dim before As Vector3 = camera.GetPosition()
        viewer.FormMouseDown(Nothing, Mouse(MouseButtons.Right, 100, 100))
        viewer.FormMouseMove(Nothing, Mouse(MouseButtons.Right, 100, 90))
        viewer.FormMouseUp(Nothing, Mouse(MouseButtons.Right, 100, 90))
        Assert.Equal("Elevator", viewer.CurrentMouseMode)
        Assert.Equal(before.Z + 5, camera.PositionZ, 3)
        Assert.Equal(5.0F, camera.FocusZ, 3)

        ' Walk: a left drag upwards steps toward the focus, keeping Z.
        before = camera.GetPosition()
        viewer.FormMouseDown(Nothing, Mouse(MouseButtons.Left, 100, 100))
        viewer.FormMouseMove(Nothing, Mouse(MouseButtons.Left, 100, 96))
        viewer.FormMouseUp(Nothing, Mouse(MouseButtons.Left, 100, 96))
        Assert.Equal("Walk", viewer.CurrentMouseMode)
        Assert.True((camera.GetPosition() - camera.GetFocus()).Length() < (before - camera.GetFocus()).Length() + 2)
        Assert.Equal(before.Z, camera.PositionZ, 3)

        ' Pan: a middle drag shifts the view centre and gives the mode back on release.
        viewer.FormMouseDown(Nothing, Mouse(MouseButtons.Middle, 100, 100))
        viewer.FormMouseMove(Nothing, Mouse(MouseButtons.Middle, 180, 100))
        Assert.Equal("Pan", viewer.CurrentMouseMode)
        viewer.FormMouseUp(Nothing, Mouse(MouseButtons.Middle, 180, 100))
        Assert.Equal("Walk", viewer.CurrentMouseMode)
        Assert.NotEqual(0.0F, viewer.Graphics.D3D.DX)

        ' Wheel: one notch toward the user widens the view by 1.1, one away narrows it back.
        Dim zoom As Single = viewer.ZoomFactor
        viewer.FormMouseWheel(Nothing, Mouse(MouseButtons.None, 512, 384, -120))
        Assert.Equal(zoom * 1.1F, viewer.ZoomFactor, 4)
        viewer.FormMouseWheel(Nothing, Mouse(MouseButtons.None, 512, 384, 120))
        Assert.Equal(zoom, viewer.ZoomFactor, 4)

        ' Double-click: back to the home view.
        viewer.FormMouseDoubleClick(viewer.MainForm, Mouse(MouseButtons.Left, 10, 10))
        Assert.Equal(New Vector3(0, 0, -10), camera.GetPosition())
        Assert.Equal(New Vector3(0, 0, 1), camera.GetFocus())
        Assert.Equal(0.0F, viewer.Graphics.D3D.DX)
        viewer.Shutdown()
    End Sub

End Class
