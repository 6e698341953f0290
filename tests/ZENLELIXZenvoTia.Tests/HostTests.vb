Imports System.IO
Imports SharpDX
Imports ZENLELIX.ZenvoTia.DX11.Graphics

''' <summary>
''' The engine as a host program embeds it in a PictureBox.
''' </summary>
Public Class HostTests

    ''' <summary>
    ''' Every element of a fresh ModelFormat array starts with all fields zero, so only two
    ''' coordinates need setting: the triangle is (0,0,0), (1,0,0), (0,1,0), which the frame tests
    ''' count as three indices.
    ''' </summary>
    Friend Shared Function Triangle() As Model.ModelFormat()
        Dim vertices(2) As Model.ModelFormat
        vertices(1).x = 1
        vertices(2).y = 1
        Return vertices
    End Function

    ''' <summary>
    ''' Count segments from (i, 0, 0) to (i, 1, 0): 2 * count vertices.
    ''' </summary>
    Friend Shared Function Segments(ByVal count As Integer) As Lines.ModelFormat()
        ' Segment i uses slots 2i and 2i+1, so the array needs 2 * count slots, upper bound 2 *
        ' count - 1; for count 3 that is six vertices, from (0,0,0)-(0,1,0) up to (2,0,0)-(2,1,0).
        Dim vertices(2 * count - 1) As Lines.ModelFormat
        For i As Integer = 0 To count - 1
            vertices(2 * i).x = i
            vertices(2 * i + 1).x = i
            vertices(2 * i + 1).y = 1
        Next
        Return vertices
    End Function

    ''' <summary>
    ''' The same three corners as Triangle, in the vertex format of unshaded areas; the scene tests
    ''' count it as three indices.
    ''' </summary>
    Friend Shared Function Area() As UnShaddedAreas.ModelFormat()
        Dim vertices(2) As UnShaddedAreas.ModelFormat
        vertices(1).x = 1
        vertices(2).y = 1
        Return vertices
    End Function

    <Fact>
    Public Sub HostEmbedsTheEngineInAPictureBox()
        ' Nothing takes the InitializeGraphics overload without the flag, and
        ' GetValueOrDefault(True) expects that overload to turn multisampling on; True and False
        ' are passed through as given.
        For Each multisampling As Boolean? In New Boolean?() {Nothing, True, False}
            Dim engine As DX11.System.System = StartHost(400, 300, multisampling)
            Assert.True(engine.UsingPictureBox)
            Assert.Equal(New Size(400, 300), engine.MainPicture.ClientSize)
            Assert.Equal(multisampling.GetValueOrDefault(True), engine.Graphics.D3D.DoMultiSampling)
            Dim swapChain As SharpDX.DXGI.SwapChain = engine.Graphics.D3D.SwapChain
            ' RenderFrame and RenderFrameBlank each present once, so the swap chain of each new
            ' engine goes from zero to two presents.
            engine.RenderFrame()
            engine.RenderFrameBlank()
            Assert.Equal(2, swapChain.PresentCount)
            ' Each pass closes its engine and host form before the next engine is started.
            Close(engine)
        Next
    End Sub

    <Fact>
    Public Sub SceneContentIsDrawnEachFrameAndClearReleasesIt()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim graphics As DX11.Graphics.Graphics = engine.Graphics
        Assert.True(graphics.InitializeColorShader(engine.MainPicture.Handle))
        ' The first model gets a 4 by 4 bitmap; the second gets no bitmap, and the third has no
        ' vertices at all.
        Assert.True(graphics.InitializeOneModel(Triangle(), False, New Bitmap(4, 4)))
        Assert.True(graphics.InitializeOneModel(Triangle(), True, Nothing))
        Assert.True(graphics.InitializeOneModel(New Model.ModelFormat() {}, True, Nothing))
        Assert.True(graphics.InitializeLines(Segments(1), Nothing))
        Assert.True(graphics.InitializeUnShaddedAreas(Area(), Nothing))
        Dim points(7) As Points.ModelFormat
        Assert.True(graphics.InitializePoints(points, Nothing))
        ' All three models are kept, the empty one included; m_Models is indexed from zero here,
        ' so (1) is the second model, which still holds a texture resource, and (2) is the empty
        ' third, whose index count stays zero.
        Assert.Equal(3, graphics.m_Models.Count)
        Assert.NotNull(graphics.m_Models(1).Texture.TextureResource)
        Assert.Equal(0, graphics.m_Models(2).IndexCount)

        ' Reflection pass: models 3 + 3. Scene: models 3 + 3, line 2, area 3, points 8, floor 6.
        Dim context As SharpDX.Direct3D11.DeviceContext = graphics.D3D.DeviceContext
        ' The sum of the comment above is 6 + 6 + 2 + 3 + 8 + 6 = 31 indices for one Frame; the
        ' counter is read again before each frame so only that frame's draws are compared.
        Dim drawn As Long = context.DrawnIndexCount
        graphics.Frame()
        Assert.Equal(drawn + 31, context.DrawnIndexCount)
        ' Hiding textures takes six indices off, 31 to 25, as many as the reflection pass of the
        ' two triangles.
        graphics.DoNotShowTexture = True
        drawn = context.DrawnIndexCount
        graphics.Frame()
        Assert.Equal(drawn + 25, context.DrawnIndexCount)
        ' Hiding the floor takes off its six indices, 25 to 19.
        graphics.DoNotShowFloor = True
        drawn = context.DrawnIndexCount
        graphics.Frame()
        Assert.Equal(drawn + 19, context.DrawnIndexCount)

        ' Clear empties all four scene collections; with texture and floor still hidden, the next
        ' frame adds no indices at all.
        graphics.Clear()
        Assert.Empty(graphics.m_Models)
        Assert.Empty(graphics.m_Lines)
        Assert.Empty(graphics.m_UnShaddedAreas)
        Assert.Empty(graphics.m_Points)
        drawn = context.DrawnIndexCount
        graphics.Frame()
        Assert.Equal(drawn, context.DrawnIndexCount)
        Close(engine)
    End Sub

    <Fact>
    Public Sub StoryModeDrawsEveryStorysLinesAndAreas()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim graphics As DX11.Graphics.Graphics = engine.Graphics
        Assert.True(graphics.InitializeColorShader(engine.MainPicture.Handle))
        ' Line set i holds i + 1 segments, so the five sets have 2, 4, 6, 8 and 10 indices.
        For i As Integer = 0 To 4
            ' Segments(i + 1) gives i + 1 segments at two indices each.
            graphics.InitializeLines(Segments(i + 1), Nothing)
        Next
        graphics.InitializeUnShaddedFrameAreas(Area(), Nothing)
        graphics.InitializeUnShaddedAreas(Area(), Nothing)
        ' Story i starts its frame areas and areas at i - 1, though only story 1 has one of each.
        graphics.InitializeStoryArrays(3)
        graphics.AddOneStoryIndices(1, 0, 0, 0, 0)
        graphics.AddOneStoryIndices(2, 0, 2, 1, 1)
        graphics.AddOneStoryIndices(3, 0, 3, 2, 2)
        ' RenderForStorys switches Frame to drawing by the story arrays set up above.
        graphics.RenderForStorys = True
        graphics.DoNotShowTexture = True
        graphics.DoNotShowFloor = True

        Dim context As SharpDX.Direct3D11.DeviceContext = graphics.D3D.DeviceContext
        Dim drawn As Long = context.DrawnIndexCount
        graphics.Frame()
        ' Every line set is drawn once, 2 + 4 + 6 + 8 + 10 = 30 indices, plus three for the frame
        ' area and three for the area, 36 in all; texture and floor are off, so their indices stay
        ' out of the count.
        Assert.Equal(drawn + 2 + 4 + 6 + 8 + 10 + 3 + 3, context.DrawnIndexCount)
        Close(engine)
    End Sub

    <Fact>
    Public Sub RendererSetUpCallsAndStateSwitches()
        Dim viewer As DX11.System.System = StartViewer()
        Dim graphics As DX11.Graphics.Graphics = viewer.Graphics
        Dim handle As IntPtr = viewer.MainForm.Handle
        Dim messages() As String = Nothing
        ' Builds the Direct3D objects on the viewer's main form handle with the viewer's
        ' configuration; the set-up calls below use that device.
        Assert.True(graphics.InitializeD3D(viewer.Configuration, handle, messages))
        ' The first three numbers are the camera position, so PositionYG reads back the 2 passed
        ' as y.
        graphics.InitializeCamera(1, 2, 3, 0, 0, 0)
        Assert.Equal(2.0F, graphics.Camera.PositionYG)
        ' Both lights start with an ambient colour of 0.35 grey, fully opaque.
        graphics.InitializeLight()
        Assert.Equal(New Vector4(0.35F, 0.35F, 0.35F, 1), graphics.Light.AmbientColor)
        graphics.InitializeSpotLight()
        Assert.Equal(New Vector4(0.35F, 0.35F, 0.35F, 1), graphics.SpotLight.AmbientColor)
        Assert.True(graphics.InitializeLightShader(handle))
        Assert.True(graphics.InitializeSpotLightShader(handle))
        Assert.True(graphics.InitializeColorShader(handle))
        Assert.True(graphics.InitializeTextureShader(handle))
        ' A 64 by 48 render texture; it is bound as the render target further down to check
        ' SetBackBufferRenderTarget.
        Assert.True(graphics.InitializeRenderTexture(handle, 64, 48))
        Assert.True(graphics.InitializeReflectionShader(handle))
        ' The results of the depth and shadow shaders are not checked; the frame only has to draw
        ' at least one index with everything set up.
        graphics.InitializeDepthShader(handle)
        graphics.InitializeShadowShader(handle)
        Dim drawn As Long = graphics.D3D.DeviceContext.DrawnIndexCount
        graphics.Frame()
        Assert.True(graphics.D3D.DeviceContext.DrawnIndexCount > drawn)

        Dim starts As New List(Of Func(Of DX11.Graphics.DX11, Boolean)) From {
            Function(d) d.Initialize(viewer.Configuration, handle, messages),
            Function(d) d.Initialize(viewer.Configuration, handle, messages, False),
            Function(d) d.InitializeOld(viewer.Configuration, handle, messages),
            Function(d) d.InitializeOld1(viewer.Configuration, handle, messages)}
        ' Each start works on a new DX11 object, separate from the viewer's: it must bind its own
        ' render target view, set a first viewport 1024 wide and a projection that is not all
        ' zero, and Shutdown must leave Device Nothing.
        For Each start As Func(Of DX11.Graphics.DX11, Boolean) In starts
            Dim other As New DX11.Graphics.DX11()
            Assert.True(start(other))
            Assert.Same(other.RenderTargetView, other.DeviceContext.OutputMerger.RenderTargetView)
            Assert.Equal(1024.0F, other.DeviceContext.Rasterizer.GetViewports()(0).Width)
            Assert.NotEqual(Matrix.Zero, other.ProjectionMatrix)
            other.Shutdown()
            Assert.Null(other.Device)
        Next

        Dim d3d As DX11.Graphics.DX11 = graphics.D3D
        Dim merger As SharpDX.Direct3D11.OutputMergerStage = d3d.DeviceContext.OutputMerger
        ' Each switch puts the matching state object on the output merger, so the asserts compare
        ' by reference with the states the DX11 object holds.
        d3d.TurnZBufferOff()
        Assert.Same(d3d.depthDisabledStencilState, merger.DepthStencilState)
        d3d.TurnZBufferOn()
        Assert.Same(d3d.DepthStencilState, merger.DepthStencilState)
        d3d.TurnOnAlphaBlending()
        Assert.Same(d3d.alphaEnableBlendingState, merger.BlendState)
        d3d.TurnOffAlphaBlending()
        Assert.Same(d3d.alphaDisableBlendingState, merger.BlendState)
        ' Depth bias goes into the rasterizer state's description: 1000 when on, and the 0 passed
        ' to TurnOffDepthBias when off.
        d3d.TurnOnDepthBias(1000)
        Assert.Equal(1000, d3d.DeviceContext.Rasterizer.State.Description.DepthBias)
        d3d.TurnOffDepthBias(0)
        Assert.Equal(0, d3d.DeviceContext.Rasterizer.State.Description.DepthBias)
        ' Drawing into the render texture replaces the back buffer's view;
        ' SetBackBufferRenderTarget is needed before drawing to the window again.
        graphics.RenderTexture.SetRenderTarget(d3d.DeviceContext, d3d.DepthStencilView)
        Assert.NotSame(d3d.RenderTargetView, merger.RenderTargetView)
        d3d.SetBackBufferRenderTarget()
        Assert.Same(d3d.RenderTargetView, merger.RenderTargetView)
        Dim presented As Integer = d3d.SwapChain.PresentCount
        ' A BeginScene and EndScene pair presents exactly once.
        d3d.BeginScene(1, 1, 1, 1)
        d3d.EndScene()
        Assert.Equal(presented + 1, d3d.SwapChain.PresentCount)
        viewer.Shutdown()
    End Sub

    <Fact>
    Public Sub TextsAreQueuedDrawnThroughTheFontBatchAndCleared()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim graphics As DX11.Graphics.Graphics = engine.Graphics
        graphics.ClearDXLegendTextData()
        ' The first temp text runs from (0,0,0) toward (1,0,0); the second uses the overload that
        ' takes an angle, 90, and the colour 65280.
        graphics.DXAddOneTempText("between", 0, 0, 0, 1, 0, 0, 255)
        graphics.DXAddOneTempText("at", 0, 0, 0, 90, 65280)
        graphics.DXAddOneLegendText("legend", 10, 20, 0, 0, 255)
        ' Labels are written into the queue directly: it counts from slot 1, so one label needs
        ' arrays up to index 1, with twelve rows, 0 to 11, of data per label.
        graphics.DXNumberTexts = 1
        ReDim graphics.DXTextString(1)
        ReDim graphics.DXTextData(11, 1)
        graphics.DXTextString(1) = "label"
        graphics.DXTextData(2, 1) = 1
        graphics.DXTextData(6, 1) = 1
        graphics.SnapText = "snap"
        graphics.SnapTextX = 50
        graphics.SnapTextY = 60
        ' One Frame sends every queue through the font batch in this order: snap text, labels,
        ' temp texts in the order added, then legend texts.
        graphics.Frame()
        Assert.Equal({"snap", "label", "between", "at", "legend"}, graphics.FontBatch.Batch.DrawnStrings)

        ' A non-zero GDI text count, so the asserts below show that the clears reset it too.
        graphics.DXNumberGDITexts = 1
        graphics.ClearTempLinesAndTexts()
        graphics.ClearDXTextData()
        graphics.ClearDXLegendTextData()
        graphics.SnapText = ""
        Assert.Equal(0, graphics.DXNumberTempTexts)
        Assert.Equal(0, graphics.DXNumberTexts)
        Assert.Equal(0, graphics.DXNumberGDITexts)
        Assert.Equal(0, graphics.DXNumberLegendTexts)

        ' A label queued after the clear, growing the queue as the add functions grow theirs.
        graphics.DXNumberTexts = 1
        ' ReDim Preserve grows the arrays to slot 1 while keeping what they hold, the way the add
        ' functions grow their queues.
        ReDim Preserve graphics.DXTextString(1)
        ReDim Preserve graphics.DXTextData(11, 1)
        graphics.DXTextString(1) = "again"
        graphics.DXTextData(2, 1) = 1
        graphics.DXTextData(6, 1) = 1
        graphics.Frame()
        ' Only this frame's text is in the batch: the cleared temp and legend texts and the empty
        ' snap text no longer appear.
        Assert.Equal({"again"}, graphics.FontBatch.Batch.DrawnStrings)
        Close(engine)
    End Sub

    <Fact>
    Public Sub OverlayLinesAreBuiltAndDrawn()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim graphics As DX11.Graphics.Graphics = engine.Graphics
        Assert.True(graphics.InitializeColorShader(engine.MainPicture.Handle))
        ' A frame gives the camera its view, through which screen points are placed.
        graphics.Frame()

        ' With False the end points are world coordinates stored as given, so the second vertex
        ' keeps z = 1; with True they are screen pixels placed through the camera, so the first
        ' vertex maps back to (10, 20).
        graphics.DXAddOneTempLine(0, 0, 0, 1, 1, 1, 255, False)
        graphics.DXAddOneTempLine(10, 20, 0.5, 100, 120, 0.5, 255, True)
        Assert.Equal(2, graphics.m_TempLines.Count)
        Assert.Equal(1.0F, graphics.m_TempLines(0).ModelObject(1).z)
        Dim first As Lines.ModelFormat = graphics.m_TempLines(1).ModelObject(0)
        Dim x, y, z As Double
        graphics.TransformRealToScreen(first.x, first.y, first.z, x, y, z)
        Assert.Equal(10, x, 2)
        Assert.Equal(20, y, 2)

        ' The two lines become one model of 4 indices, two per line.
        graphics.DXNumberBoundingBoxLines = 2
        ReDim graphics.DXBoundingBoxLines(7, 2)
        graphics.DXBoundingBoxLines(4, 1) = 1
        graphics.DXBoundingBoxLines(5, 2) = 1
        graphics.CreateBoundingBoxLines()
        Assert.Equal(4, graphics.m_BoundingBoxLines.Single().IndexCount)

        ' Legend lines A-B and C-D also fill the quad between them with two triangles.
        graphics.DXNumberLegendLines = 2
        ReDim graphics.DXLegendLines(7, 2)
        graphics.DXLegendLines(1, 1) = 10   ' A
        graphics.DXLegendLines(4, 1) = 110  ' B
        graphics.DXLegendLines(1, 2) = 110  ' C
        graphics.DXLegendLines(2, 2) = 50
        graphics.DXLegendLines(4, 2) = 10   ' D
        graphics.DXLegendLines(5, 2) = 50
        ' Rows 1, 2, 4 and 5 act as x1, y1, x2, y2: A (10,0), B (110,0), C (110,50), D (10,50);
        ' the area repeats line vertices 0,1,2 and 3,2,0, the triangles A-B-C and D-C-A, which
        ' cover the 100 by 50 rectangle.
        graphics.CreateLegendLines()
        Dim line As UnShaddedAreas.ModelFormat() = graphics.m_LegendLines.Single().ModelObject
        Dim area As UnShaddedAreas.ModelFormat() = graphics.m_UnShaddedLegendAreas.Single().ModelObject
        Assert.Equal(4, graphics.m_LegendLines.Single().IndexCount)
        Assert.Equal(6, graphics.m_UnShaddedLegendAreas.Single().IndexCount)
        Dim order As Integer() = {0, 1, 2, 3, 2, 0}
        For i As Integer = 0 To 5
            Assert.Equal(line(order(i)).x, area(i).x)
            Assert.Equal(line(order(i)).y, area(i).y)
        Next

        graphics.DXNumberSelectionLines = 1
        ReDim graphics.DXSelectionLines(6, 1)
        graphics.DXSelectionLines(4, 1) = 1
        ' A colour of 255 unpacks to opaque red; with no argument the lines come out (1, 0, 1),
        ' magenta.
        graphics.CreateSelectionLines(255)
        Assert.Equal(New Color4(1, 0, 0, 1), graphics.m_SelectionLines.Single().ModelObject(0).clr)
        graphics.CreateSelectionLines()
        Assert.Equal(New Color4(1, 0, 1, 1), graphics.m_SelectionLines.Single().ModelObject(1).clr)

        ' Empties any handle lines first; the second line, with row 8 set to -1, starts at (30,
        ' 40, 0.5), and that start ends up at screen pixel (30, 40).
        graphics.DXInitializeHandleLinesAndTexts()
        graphics.DXNumberHandleLines = 2
        ReDim graphics.DXHandleLines(8, 2)
        graphics.DXHandleLines(4, 1) = 1
        graphics.DXHandleLines(1, 2) = 30
        graphics.DXHandleLines(2, 2) = 40
        graphics.DXHandleLines(3, 2) = 0.5
        graphics.DXHandleLines(8, 2) = -1
        graphics.CreateSelectionTempHandleLines()
        ' Vertex 2 is the first vertex of the second line, at two vertices per line.
        Dim handle As Lines.ModelFormat = graphics.m_TempHandleLines.Single().ModelObject(2)
        graphics.TransformRealToScreen(handle.x, handle.y, handle.z, x, y, z)
        Assert.Equal(30, x, 2)
        Assert.Equal(40, y, 2)

        ' ClearLegendLines also empties the legend areas built with the legend lines, and
        ' DXInitializeHandleLinesAndTexts empties the temp handle lines.
        graphics.ClearLegendLines()
        graphics.ClearSelectionLines()
        graphics.DXInitializeHandleLinesAndTexts()
        Assert.Empty(graphics.m_LegendLines)
        Assert.Empty(graphics.m_UnShaddedLegendAreas)
        Assert.Empty(graphics.m_SelectionLines)
        Assert.Empty(graphics.m_TempHandleLines)
        Close(engine)
    End Sub

    ''' <summary>
    ''' Whether a pixel of the colour lies within a box from (x - 30, y - 5) to (x + 30, y + 45).
    ''' </summary>
    Private Shared Function HoldsColourNear(ByVal canvas As Bitmap, ByVal colour As Drawing.Color, ByVal x As Double, ByVal y As Double) As Boolean
        ' The box is clipped to the canvas, so near an edge it shrinks instead of reading outside
        ' the bitmap; the scan stops at the first pixel whose ARGB value, alpha included, matches.
        For px As Integer = Math.Max(0, CInt(x) - 30) To Math.Min(canvas.Width - 1, CInt(x) + 30)
            For py As Integer = Math.Max(0, CInt(y) - 5) To Math.Min(canvas.Height - 1, CInt(y) + 45)
                If canvas.GetPixel(px, py).ToArgb() = colour.ToArgb() Then Return True
            Next
        Next
        Return False
    End Function

    <Fact>
    Public Sub GdiPlusLinesAndTextsTakeTheConvertedColours()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim graphics As DX11.Graphics.Graphics = engine.Graphics
        Using canvas As New Bitmap(400, 300)
            ' Grap is the GDI+ surface the engine draws on, pointed here at an off-screen bitmap
            ' so its pixels can be read back.
            graphics.Grap = Global.System.Drawing.Graphics.FromImage(canvas)
            ' Colours are integers with red in the low byte. A frame draws the GDI+ text queue.
            graphics.DXNumberGDITexts = 1
            ReDim graphics.DXGDITextString(1)
            ReDim graphics.DXGDITextData(9, 1)
            graphics.DXGDITextString(1) = "W"
            ' Red and green, 255 + 255 * 256, make yellow; the label below uses 255 * 256 + 255 *
            ' 65536, green and blue, which makes cyan. The asserts look for the yellow text near
            ' the screen point of (2, 0, 0) and the cyan one near (-2, 0, 0).
            graphics.DXGDITextData(1, 1) = 255 + 255 * 256
            graphics.DXGDITextData(2, 1) = 20
            graphics.DXGDITextData(3, 1) = 2
            graphics.DXNumberTexts = 1
            ReDim graphics.DXTextString(1)
            ReDim graphics.DXTextData(11, 1)
            graphics.DXTextString(1) = "W"
            graphics.DXTextData(1, 1) = 255 * 256 + 255 * 65536
            graphics.DXTextData(2, 1) = 20
            graphics.DXTextData(3, 1) = -2
            engine.RenderFrame()
            graphics.DrawTextGDIPlus()

            ' A 3-pixel red line along y = 10, so its middle pixel (50, 10) must be pure red.
            graphics.DrawOneLine(0, 10, 100, 10, 255, 3, False)
            ' Element 1 of each array gives a line from (0, 30) to (100, 30) in 65280, pure green,
            ' which GDI+ names Lime.
            graphics.DrawLines({0, 0}, {0, 30}, {0, 100}, {0, 30}, 65280, 3)
            ' One selection line, again from element 1: (0, 50) to (100, 50) in 255 * 65536, blue,
            ' 3 pixels wide.
            graphics.DrawSelectionLines(1, {0, 0}, {0, 50}, {0, 100}, {0, 50}, {0, 255 * 65536}, {0, 3})
            graphics.DXNumberSelectionLines = 1
            ReDim graphics.DXSelectionLines(6, 1)
            ' A selection line in world coordinates from (-3, -2) to (3, -2); its middle, the
            ' screen point of (0, -2, 0), must be red within one pixel up or down.
            graphics.DXSelectionLines(1, 1) = -3
            graphics.DXSelectionLines(2, 1) = -2
            graphics.DXSelectionLines(4, 1) = 3
            graphics.DXSelectionLines(5, 1) = -2
            graphics.DrawAllSelectionLines()

            Assert.Equal(Drawing.Color.Red.ToArgb(), canvas.GetPixel(50, 10).ToArgb())
            Assert.Equal(Drawing.Color.Lime.ToArgb(), canvas.GetPixel(50, 30).ToArgb())
            Assert.Equal(Drawing.Color.Blue.ToArgb(), canvas.GetPixel(50, 50).ToArgb())
            Dim x, y, z As Double
            graphics.TransformRealToScreen(0, -2, 0, x, y, z)
            Assert.Contains(Drawing.Color.Red.ToArgb(), {canvas.GetPixel(CInt(x), CInt(y) - 1).ToArgb(), canvas.GetPixel(CInt(x), CInt(y)).ToArgb(), canvas.GetPixel(CInt(x), CInt(y) + 1).ToArgb()})
            graphics.TransformRealToScreen(2, 0, 0, x, y, z)
            Assert.True(HoldsColourNear(canvas, Drawing.Color.Yellow, x, y))
            graphics.TransformRealToScreen(-2, 0, 0, x, y, z)
            Assert.True(HoldsColourNear(canvas, Drawing.Color.Cyan, x, y))
        End Using
        Close(engine)
    End Sub

    <Fact>
    Public Sub SaveImageWritesTheFrameToAFile()
        Dim engine As DX11.System.System = StartHost(320, 240)
        engine.Graphics.BackGroundColor = Drawing.Color.FromArgb(255, 40, 80, 120)
        engine.RenderFrame()
        ' A unique name in the temp folder, deleted in Finally even when an assert fails.
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "zenvotia-" & Guid.NewGuid().ToString("N") & ".png")
        Try
            ' SaveImage both writes the file and returns the frame as a Bitmap, which is disposed
            ' here; both must be 320 by 240.
            Using frame As Bitmap = engine.SaveImage(fileName)
                Assert.Equal(New Size(320, 240), frame.Size)
            End Using
            Using saved As New Bitmap(fileName)
                Assert.Equal(New Size(320, 240), saved.Size)
                ' The empty frame is all background, so the centre pixel (160, 120) of the saved
                ' file reads back the 40, 80, 120 colour.
                Assert.Equal(engine.Graphics.BackGroundColor.ToArgb(), saved.GetPixel(160, 120).ToArgb())
            End Using
        Finally
            File.Delete(fileName)
        End Try
        Close(engine)
    End Sub

    <Fact>
    Public Sub ClearShutdownAndDisposeReleaseTheEngine()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim graphics As DX11.Graphics.Graphics = engine.Graphics
        graphics.InitializeLines(Segments(1), Nothing)
        graphics.InitializeOneModel(Triangle(), True, Nothing)
        ' Clear on the engine empties the scene's lines and models but keeps the floor model.
        engine.Clear()
        Assert.Empty(graphics.m_Lines)
        Assert.Empty(graphics.m_Models)
        Assert.NotNull(graphics.FloorModel)
        ' Shutdown(False) drops Graphics, Input, the line list and the D3D object but leaves the
        ' picture box undisposed; Close then disposes the host form.
        engine.Shutdown(False)
        Assert.Null(engine.Graphics)
        Assert.Null(engine.Input)
        Assert.Null(graphics.m_Lines)
        Assert.Null(graphics.D3D)
        Assert.False(engine.MainPicture.IsDisposed)
        Close(engine)

        Dim viewer As DX11.System.System = StartViewer()
        Dim form As Form = viewer.MainForm
        ' For the viewer, Shutdown disposes its main form and sets MainForm to Nothing.
        viewer.Shutdown()
        Assert.Null(viewer.MainForm)
        Assert.True(form.IsDisposed)

        engine = StartHost(400, 300)
        graphics = engine.Graphics
        Assert.True(graphics.InitializeColorShader(engine.MainPicture.Handle))
        Assert.True(graphics.InitializeDepthShader(engine.MainPicture.Handle))
        graphics.InitializeLines(Segments(1), Nothing)
        Dim device As SharpDX.Direct3D11.Device = graphics.D3D.Device
        ' Disposing Graphics disposes the device and leaves the line list empty, where Shutdown
        ' sets it to Nothing.
        graphics.Dispose()
        Assert.True(device.IsDisposed)
        Assert.Empty(graphics.m_Lines)
        ' The host form is disposed directly instead of through Close, which would also call
        ' Shutdown on the engine.
        engine.MainPicture.FindForm().Dispose()
    End Sub

End Class
