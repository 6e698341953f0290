Imports SharpDX

''' <summary>
''' View control and coordinates, and the orthographic and perspective branches
''' of the zoom functions.
''' </summary>
Public Class ViewTests

    Private Shared Function IsOrthographic(ByVal projection As Matrix) As Boolean
        Return projection.M44 = 1 AndAlso projection.M34 = 0
    End Function

    <Fact>
    Public Sub FocusProjectsToTheMiddleAndScreenPointsMapBack()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim graphics As DX11.Graphics.Graphics = engine.Graphics
        graphics.InitializeCamera(3, -10, 5, 1, 2, 0)
        graphics.Camera.Render()
        Dim x, y, z As Double
        Assert.True(graphics.TransformRealToScreen(1, 2, 0, x, y, z))
        Assert.Equal(200, x, 3)
        Assert.Equal(150, y, 3)
        Assert.True(graphics.GetProjectedCoordinates(2, 3, 1, x, y, z))
        Dim rx, ry, rz As Double
        Assert.True(graphics.TransformScreenToReal(x, y, z, rx, ry, rz))
        Assert.Equal(2, rx, 3)
        Assert.Equal(3, ry, 3)
        Assert.Equal(1, rz, 3)
        Dim moved As Vector4 = graphics.MatrixXVector(New Vector4(1, 2, 3, 1), Matrix.Translation(5, 6, 7))
        Assert.Equal(New Vector4(1, 2, 3, 39), moved)
        Close(engine)
    End Sub

    <Fact>
    Public Sub RecalculateMatricesBuildsPerspectiveOrOrthographicViews()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim d3d As DX11.Graphics.DX11 = engine.Graphics.D3D
        engine.SetScreenNear(0.5F)
        engine.SetScreendepth(500)
        engine.SetZoomFactor(0.5F)
        engine.RecalculateMatrices()
        ' Perspective: the near plane is ZoomFactor wide, so M11 = 2 * near / zoom.
        Assert.False(IsOrthographic(d3d.ProjectionMatrix))
        Assert.Equal(2.0F, d3d.ProjectionMatrix.M11, 4)

        engine.SetPerspective(False)
        engine.SetZoomFactor(0.01F)
        engine.RecalculateMatrices()
        ' Orthographic: ZoomFactor units a pixel, 400 pixels show 4 units.
        Assert.True(IsOrthographic(d3d.ProjectionMatrix))
        Assert.Equal(0.5F, d3d.ProjectionMatrix.M11, 4)

        engine.SetPerspective(True)
        engine.SetOrthoView(3)
        engine.RecalculateMatrices()
        Assert.True(IsOrthographic(d3d.ProjectionMatrix))
        Close(engine)
    End Sub

    <Fact>
    Public Sub ZoomFunctionsFollowTheViewKind()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim d3d As DX11.Graphics.DX11 = engine.Graphics.D3D
        Dim picture As PictureBox = engine.MainPicture
        Dim xmax, xmin, ymax, ymin As Double

        ' Perspective (the default view).
        engine.SetZoomFactor(1)
        engine.PerformZoomWheelIn3D(picture, 2, 200, 150)
        Assert.Equal(2.0F, engine.ZoomFactor, 4)
        Assert.False(IsOrthographic(d3d.ProjectionMatrix))
        engine.PerformZoomWindow3D(picture, 100, 75, 300, 225)
        Assert.Equal(1.0F, engine.ZoomFactor, 4)
        Assert.False(IsOrthographic(d3d.ProjectionMatrix))
        ' 1 unit across the near plane (0.1) at the camera's distance 11 is 110 units on 400 pixels.
        Assert.Equal(400 / 110, engine.FindModelPixelPerUnit(picture), 4)
        ' The limits on the near plane, which is ZoomFactor wide.
        engine.SetZoomFactor(2)
        engine.GetPresentLimits(picture, xmax, xmin, ymax, ymin)
        Assert.Equal(-1, xmin, 4)
        Assert.Equal(1, xmax, 4)
        Assert.Equal(-1, ymin, 4)
        Assert.Equal(1, ymax, 4)
        engine.InitializeProjectionMatrix(picture, -10, -5, 30, 5, 45)
        Assert.False(IsOrthographic(d3d.ProjectionMatrix))
        Assert.Equal(engine.ZoomFactor, engine.m_ZoomFactorOriginal)

        ' Orthographic.
        engine.SetPerspective(False)
        engine.InitializeProjectionMatrix(picture, -10, -5, 10, 5, 0)
        Assert.True(IsOrthographic(d3d.ProjectionMatrix))
        Assert.Equal(0.05F, engine.ZoomFactor, 4)
        Assert.Equal(0.1F, d3d.ProjectionMatrix.M11, 4)
        engine.PerformZoomWheelIn3D(picture, 2, 200, 150)
        Assert.Equal(0.1F, engine.ZoomFactor, 4)
        Assert.Equal(0.05F, d3d.ProjectionMatrix.M11, 4)
        Assert.Equal(10, engine.FindModelPixelPerUnit(picture), 3)
        engine.GetPresentLimits(picture, xmax, xmin, ymax, ymin)
        Assert.Equal(-20, xmin, 3)
        Assert.Equal(20, xmax, 3)
        Assert.Equal(15, ymax, 3)
        ' A 200 by 150 box at 0.1 units a pixel shows 20 by 15 units.
        engine.PerformZoomWindow3D(picture, 100, 75, 300, 225)
        Assert.Equal(0.05F, engine.ZoomFactor, 4)
        Assert.True(IsOrthographic(d3d.ProjectionMatrix))
        Assert.Equal(2 / 20.0F, d3d.ProjectionMatrix.M11, 4)
        Assert.Equal(2 / 15.0F, d3d.ProjectionMatrix.M22, 4)

        ' The plain rectangle zoom is always orthographic.
        engine.SetPerspective(True)
        engine.PerformZoomWindow(picture, 0, 0, 200, 150)
        Assert.True(IsOrthographic(d3d.ProjectionMatrix))
        Assert.Equal(0.025F, engine.ZoomFactor, 4)

        ' A fixed orthographic view zooms the same way while Perspective is on.
        engine.SetOrthoView(3)
        engine.PerformZoomWindow3D(picture, 100, 75, 300, 225)
        Assert.Equal(2 / 5.0F, d3d.ProjectionMatrix.M11, 4)
        Assert.Equal(2 / 3.75F, d3d.ProjectionMatrix.M22, 4)
        engine.SetOrthoView(0)
        ' Extents whose height limits the fit keep the widened span in the zoom.
        engine.SetPerspective(False)
        engine.InitializeProjectionMatrix(picture, -10, -10, 10, 10, 0)
        Dim built As Matrix = d3d.ProjectionMatrix
        engine.RecalculateMatrices()
        Assert.Equal(built.M11, d3d.ProjectionMatrix.M11, 4)
        Assert.Equal(built.M22, d3d.ProjectionMatrix.M22, 4)
        Close(engine)
    End Sub

End Class
