Imports SharpDX
Imports ZENLELIX.ZenvoTia.DX11.System

''' <summary>
''' The viewer program: its start, its keys and its mouse.
''' </summary>
Public Class ViewerTests

    ''' <summary>
    ''' Startup check: the window, the camera's home pose, the light and every renderer part must
    ''' exist before the first frame, and frames must keep being presented until the form is closed.
    ''' </summary>
    <Fact>
    Public Sub ViewerOpensAndRendersUntilTheWindowCloses()
        Dim viewer As DX11.System.System = StartViewer()
        Dim graphics As DX11.Graphics.Graphics = viewer.Graphics
        Assert.True(viewer.MainForm.Visible)
        Assert.Equal(New Size(1024, 768), viewer.MainForm.ClientSize)
        ' The home camera stands 15 units behind the origin and 10 above it, and PositionZG
        ' matches that height of 10 while FocusZG stays on the floor at 0.
        Assert.Equal(New Vector3(0, -15, 10), graphics.Camera.GetPosition())
        Assert.Equal(10.0F, graphics.Camera.PositionZG)
        Assert.Equal(0.0F, graphics.Camera.FocusZG)
        Assert.Equal(32.0F, graphics.Light.SpecularPower)
        Assert.NotNull(graphics.SpotLight)
        Assert.NotNull(graphics.LightShader)
        Assert.NotNull(graphics.SpotLightShader)
        Assert.NotNull(graphics.TextureShader)
        Assert.NotNull(graphics.ReflectionShader)
        Assert.NotNull(graphics.RenderTexture)
        ' Six indices are two triangles, so the floor is a single textured quad.
        Assert.Equal(6, graphics.FloorModel.IndexCount)
        Assert.NotNull(graphics.FloorModel.Texture.TextureResource)

        ' The swap chain is held in a local so its present count can still be read once the run
        ' loop has returned.
        Dim swapChain As SharpDX.DXGI.SwapChain = graphics.D3D.SwapChain
        Assert.True(RunUntilClosed(viewer, Sub() viewer.MainForm.Close()))
        ' More than one present shows the loop drew repeated frames, not just one, before the
        ' close was seen.
        Assert.True(swapChain.PresentCount > 1)
        viewer.Shutdown()
    End Sub

    <Fact>
    Public Sub EscapeClosesTheViewer()
        Dim viewer As DX11.System.System = StartViewer()
        Assert.True(RunUntilClosed(viewer, Sub()
            ' A copy of the key states keeps them as they were.
            Dim before As DX11.Inputs.Input = CType(viewer.Input.Clone(), DX11.Inputs.Input)
            ' The snapshot was taken before the press, so it must still show Escape as up while
            ' the live input takes the new state.
            PressKey(viewer, Keys.Escape)
            Assert.False(before.IsKeyDown(Keys.Escape))
        End Sub))
        viewer.Shutdown()

        ' Run alone initializes and shows the window itself.
        viewer = New DX11.System.System
        Assert.True(RunUntilClosed(viewer, Sub()
            Assert.True(viewer.MainForm.Visible)
            PressKey(viewer, Keys.Escape)
        End Sub))
        viewer.Shutdown()
    End Sub

    ''' <summary>
    ''' The sliders map value to colour by dividing by 100, so 60 becomes 0.6 and -50 becomes -0.5.
    ''' </summary>
    <Fact>
    Public Sub LKeyTogglesTheLightDialogThatChangesTheLight()
        Dim viewer As DX11.System.System = StartViewer()
        Assert.True(RunUntilClosed(viewer, Sub()
            Dim light As DX11.Graphics.Light = viewer.Graphics.Light
            PressKey(viewer, Keys.L)
            Dim dialog As LightForm = FieldOf(Of LightForm)(viewer, "m_LightForm")
            Assert.True(dialog.Visible)
            ' The slider opens at 15, which matches the 0.15 that the other two ambient channels
            ' still hold after only the first channel is moved.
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
            ' Moving TrackBar7 changes only the X of the direction, so Y stays 0 and Z stays 1.
            Assert.Equal(New Vector3(-0.5F, 0, 1), light.Direction)

            ' Changing the text alone updates both the main light and the spot light, with no
            ' scroll event needed.
            dialog.txtSpecularPower.Text = "12"
            Assert.Equal(12.0F, light.SpecularPower)
            Assert.Equal(12.0F, viewer.Graphics.SpotLight.SpecularPower)
            ' Text that is not a number is put back to the last good value, here "12".
            dialog.txtSpecularPower.Text = "abc"
            Assert.Equal("12", dialog.txtSpecularPower.Text)
            ' A negative power is refused, so the light keeps 12.
            dialog.txtSpecularPower.Text = "-3"
            Assert.Equal(12.0F, light.SpecularPower)

            PressKey(viewer, Keys.L)
            Assert.True(dialog.IsDisposed)
            ' A second L disposes the light dialog and clears its field, so the next L builds a
            ' fresh one.
            Assert.Null(FieldOf(Of LightForm)(viewer, "m_LightForm"))
            viewer.MainForm.Close()
        End Sub))
        viewer.Shutdown()
    End Sub

    <Fact>
    Public Sub TKeyTogglesTheTextureDialog()
        Dim viewer As DX11.System.System = StartViewer()
        Assert.True(RunUntilClosed(viewer, Sub()
            ' The flag is set before the dialog opens so its checkbox starts from the graphics
            ' state and shows unchecked.
            viewer.Graphics.DoNotShowTexture = True
            PressKey(viewer, Keys.T)
            Dim dialog As TextureForm = FieldOf(Of TextureForm)(viewer, "m_TextureForm")
            Assert.True(dialog.Visible)
            Assert.True(dialog.chkShowFloor.Checked)
            Assert.False(dialog.chkShowTexture.Checked)

            Dim context As SharpDX.Direct3D11.DeviceContext = viewer.Graphics.D3D.DeviceContext
            ' The drawn-index counter only grows, so the cost of one frame is the difference taken
            ' across a single Frame call.
            Dim drawn As Long = context.DrawnIndexCount
            viewer.Graphics.Frame()
            Dim withFloor As Long = context.DrawnIndexCount - drawn
            dialog.chkShowFloor.Checked = False
            Assert.True(viewer.Graphics.DoNotShowFloor)
            drawn = context.DrawnIndexCount
            viewer.Graphics.Frame()
            ' With the floor hidden, one frame draws fewer indices than the frame drawn with it.
            Assert.True(context.DrawnIndexCount - drawn < withFloor)
            dialog.chkShowTexture.Checked = True
            Assert.False(viewer.Graphics.DoNotShowTexture)

            PressKey(viewer, Keys.T)
            ' Unlike the light dialog, T only hides this form, so the same instance returns and
            ' keeps the unchecked floor box.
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
        Assert.True(RunUntilClosed(viewer, Sub()
            Dim form As Form = viewer.MainForm
            Dim camera As DX11.Graphics.Camera = viewer.Graphics.Camera
            Dim home As Vector3 = camera.GetPosition()
            Dim homeFocus As Vector3 = camera.GetFocus()
            ' Each drag presses at (500, 400), moves by dx and dy, and releases at the same end
            ' point, so a move of -100 in y is an upward drag of 100 pixels.
            Dim drag As Action(Of MouseButtons, Integer, Integer) =
                Sub(button, dx, dy)
                    Raise(form, "OnMouseDown", Mouse(button, 500, 400))
                    Raise(form, "OnMouseMove", Mouse(button, 500 + dx, 400 + dy))
                    Raise(form, "OnMouseUp", Mouse(button, 500 + dx, 400 + dy))
                End Sub
            ' The home view looks down at the floor, and 100 pixels of drag move a visible part of it.
            Assert.True(home.Z > homeFocus.Z AndAlso home.Z > 0)
            ' WalkStep is scaled per pixel, so one 100-pixel drag should move between 1 and 10
            ' units.
            Dim stepOf100 As Single = CSng(100 * viewer.WalkStep)
            Assert.InRange(stepOf100, 1.0F, 10.0F)

            ' Walk: a left drag upwards steps toward the focus along the ground, keeping the height.
            Dim ahead As Vector3 = homeFocus - home
            ' Dropping Z before normalising gives a unit direction on the ground, which is why a
            ' walk keeps the camera's height.
            ahead.Z = 0
            ahead.Normalize()
            drag(MouseButtons.Left, 0, -100)
            Assert.Equal("Walk", viewer.CurrentMouseMode)
            Assert.True(Vector3.Distance(home + ahead * stepOf100, camera.GetPosition()) < 0.001)
            Assert.True(Vector3.Distance(homeFocus + ahead * stepOf100, camera.GetFocus()) < 0.001)

            ' Lift: a right drag upwards raises camera and focus.
            Dim before As Vector3 = camera.GetPosition()
            Dim focus As Vector3 = camera.GetFocus()
            drag(MouseButtons.Right, 0, -100)
            Assert.Equal("Elevator", viewer.CurrentMouseMode)
            ' Height is compared to three decimals, so a 100-pixel lift adds exactly stepOf100 to
            ' both camera and focus.
            Assert.Equal(before.Z + stepOf100, camera.PositionZ, 3)
            Assert.Equal(focus.Z + stepOf100, camera.FocusZ, 3)

            ' Pan: a middle drag shifts the view centre and gives the mode back on release.
            drag(MouseButtons.Middle, 80, 0)
            ' The middle drag pans without taking over the mode, so the earlier Elevator mode is
            ' still in place afterwards.
            Assert.Equal("Elevator", viewer.CurrentMouseMode)
            ' The pan is the pixel shift divided by the form width, for example 80 / 1024 when the
            ' form is 1024 wide.
            Assert.Equal(80.0F / form.Width, viewer.Graphics.D3D.DX, 4)

            ' Orbit (Shift + middle): the focus and the distance stay, the camera goes around.
            viewer.FixedMouseMode = True
            viewer.CurrentMouseMode = "DynamicRotation"
            before = camera.GetPosition()
            focus = camera.GetFocus()
            drag(MouseButtons.Middle, 150, 0)
            Assert.Equal(focus, camera.GetFocus())
            ' The orbit keeps the distance to the focus, while the check below proves the camera
            ' actually moved more than one unit.
            Assert.Equal((before - focus).Length(), (camera.GetPosition() - focus).Length(), 3)
            Assert.True(Vector3.Distance(before, camera.GetPosition()) > 1)

            ' Turn (Shift + left): 90 pixels turn the focus a quarter around the standing camera.
            viewer.CurrentMouseMode = "Rotate"
            before = camera.GetPosition()
            Dim was As Vector3 = camera.GetFocus() - before
            drag(MouseButtons.Left, 90, 0)
            Assert.Equal(before, camera.GetPosition())
            Dim now As Vector3 = camera.GetFocus() - before
            Assert.Equal(was.Z, now.Z)
            was.Z = 0
            now.Z = 0
            Assert.Equal(was.Length(), now.Length(), 3)
            ' A dot product of zero between the old and new ground directions means a right angle,
            ' so 90 pixels give 90 degrees, one degree per pixel.
            Assert.Equal(0, Vector3.Dot(was, now), 2)
            viewer.FixedMouseMode = False

            ' Wheel: one notch toward the user widens the view by 1.1.
            Dim zoom As Single = viewer.ZoomFactor
            ' A delta of -120 is one wheel notch toward the user.
            Raise(form, "OnMouseWheel", Mouse(MouseButtons.None, 500, 400, -120))
            Assert.Equal(zoom * 1.1F, viewer.ZoomFactor, 4)

            ' Double-click: back to the home view.
            Raise(form, "OnMouseDoubleClick", Mouse(MouseButtons.Left, 10, 10))
            Assert.Equal(home, camera.GetPosition())
            Assert.Equal(homeFocus, camera.GetFocus())
            ' Besides the camera, the double-click also sets the pan offset back to zero.
            Assert.Equal(0.0F, viewer.Graphics.D3D.DX)
            form.Close()
        End Sub))
        viewer.Shutdown()
    End Sub

End Class
