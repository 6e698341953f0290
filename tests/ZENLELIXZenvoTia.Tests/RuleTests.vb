Imports System.IO
Imports ZENLELIX.ZenvoTia.DX11.Graphics
Imports ZENLELIX.ZenvoTia.DX11.System

''' <summary>
''' The rules the engine rests on: colours, text angles and queues, angles, model files and shader
''' files.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub ColourIntegersAreRedGreenBlueFromTheLowByte()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim graphics As DX11.Graphics.Graphics = engine.Graphics
        ' Red sits in the low byte, then green and blue; a negative value gives the same colour as
        ' its positive, so 255 and -255 are both opaque red.
        Assert.Equal(Color.FromArgb(255, 255, 0, 0), graphics.ConvertIntegerToColor(255))
        Assert.Equal(Color.FromArgb(255, 255, 0, 0), graphics.ConvertIntegerToColor(-255))
        Dim alpha As Integer = 255
        ' A fourth byte of 2, from 2 * 16777216, becomes the alpha and is also written back into
        ' the ByRef alpha argument.
        Assert.Equal(Color.FromArgb(2, 255, 0, 0), graphics.ConvertIntegerToColor(2 * 16777216 + 255, alpha))
        Assert.Equal(2, alpha)
        ' Integer.MinValue comes back as an ARGB of 0, fully transparent black.
        Assert.Equal(0, graphics.ConvertIntegerToColor(Integer.MinValue).ToArgb())

        ' Line colours: 0 is mid grey, others opaque through the same unpacking.
        graphics.DXAddOneTempLine(0, 0, 0, 1, 0, 0, 0, False)
        graphics.DXAddOneTempLine(0, 0, 0, 1, 0, 0, 2 * 16777216 + 65280, False)
        ' Line colours take no alpha byte: 0 becomes mid grey 128/255 on each channel, and 2 *
        ' 16777216 + 65280 becomes opaque green, the 2 dropped.
        Assert.Equal(New SharpDX.Color4(128 / 255.0F, 128 / 255.0F, 128 / 255.0F, 1), graphics.m_TempLines(0).ModelObject(0).clr)
        Assert.Equal(New SharpDX.Color4(0, 1, 0, 1), graphics.m_TempLines(1).ModelObject(0).clr)
        Close(engine)
    End Sub

    <Fact>
    Public Sub TempTextsNeverReadUpsideDownAndQueuesGrow()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim graphics As DX11.Graphics.Graphics = engine.Graphics
        ' Eight end points around the origin, one every 45 degrees; the angle stored in row 9 must
        ' have a cosine of at least zero, within rounding, so no text is turned past upright.
        Dim ends As Double(,) = {{1, 0}, {1, 1}, {0, 1}, {-1, 1}, {-1, 0}, {-1, -1}, {0, -1}, {1, -1}}
        For i As Integer = 0 To ends.GetUpperBound(0)
            graphics.DXAddOneTempText("t" & i, 0, 0, 0, ends(i, 0), ends(i, 1), 0, 255)
            Assert.True(Math.Cos(graphics.DXTempTextData(9, i + 1)) >= -0.000001, "text " & i)
        Next
        ' Slot 4 holds the end (-1, 1), stored as π/4, and slot 5 the end (-1, 0), stored as 0,
        ' both turned so their cosine stays non-negative.
        Assert.Equal(CSng(Math.PI / 4), graphics.DXTempTextData(9, 4), 5)
        Assert.Equal(0.0F, graphics.DXTempTextData(9, 5))
        ' The overload with an angle takes degrees: 90 is stored as π/2, in slot 9.
        graphics.DXAddOneTempText("angle", 0, 0, 0, 90, 255)
        Assert.Equal(CSng(Math.PI / 2), graphics.DXTempTextData(9, 9), 5)

        ' The queue started with one slot and grew, keeping what it held.
        Assert.Equal(9, graphics.DXNumberTempTexts)
        ' The queue counts from slot 1: nine texts fill slots 1 to 9, and the first string added
        ' stays in slot 1.
        Assert.True(UBound(graphics.DXTempTextString) >= 9)
        Assert.Equal("t0", graphics.DXTempTextString(1))
        Assert.Equal(1000, graphics.MaxDxTexts)

        graphics.ClearDXLegendTextData()
        ' Legend texts keep their angle as given, so 180 degrees is stored as π even though its
        ' cosine is -1.
        graphics.DXAddOneLegendText("a", 5, 6, 7, 180, 255)
        graphics.DXAddOneLegendText("b", 8, 9, 0, 0, 255)
        Assert.Equal("b", graphics.DXLegendTextString(2))
        Assert.Equal(CSng(Math.PI), graphics.DXLegendTextData(9, 1), 5)
        Assert.Equal(0.1F / 1000 * 2, graphics.DXLegendTextData(5, 1), 6)
        Close(engine)
    End Sub

    <Fact>
    Public Sub AngleOfAnIncrementIsMeasuredFromPlusX()
        Dim pi As Double = Math.PI
        ' Angles run counterclockwise from +x over 0 to 2π, so the third quadrant gives 5π/4
        ' rather than a negative value; a zero increment gives 0.
        Assert.Equal(pi / 4, DX11.System.System.CalCulateAngle2(1, 1), 9)
        Assert.Equal(3 * pi / 4, DX11.System.System.CalCulateAngle2(-1, 1), 9)
        Assert.Equal(5 * pi / 4, DX11.System.System.CalCulateAngle2(-1, -1), 9)
        Assert.Equal(7 * pi / 4, DX11.System.System.CalCulateAngle2(1, -1), 9)
        Assert.Equal(pi / 2, DX11.System.System.CalCulateAngle2(0, 2), 9)
        Assert.Equal(3 * pi / 2, DX11.System.System.CalCulateAngle2(0, -2), 9)
        Assert.Equal(pi, DX11.System.System.CalCulateAngle2(-3, 0), 9)
        Assert.Equal(0, DX11.System.System.CalCulateAngle2(0, 0), 9)
    End Sub

    <Fact>
    Public Sub ModelFilesNeedANumericCountAndAllTheirVertices()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim device As SharpDX.Direct3D11.Device = engine.Graphics.D3D.Device
        Dim cube As New Model()
        ' Cube.txt holds 36 vertices, one index each.
        Assert.True(cube.Initialize(device, "Cube.txt", "seafloor.dds"))
        Assert.Equal(36, cube.IndexCount)
        ' The first and the last line of Cube.txt: x y z tu tv nx ny nz.
        Dim vertices As Byte() = FieldOf(Of SharpDX.Direct3D11.Buffer)(cube, "m_VertexBuffer").Data
        Dim stride As Integer = SharpDX.Utilities.SizeOf(Of LightShader.Vertex)()
        Dim expected As Single()() = {New Single() {-1, -1, 1, 0, 1, 0, 0, 1}, New Single() {-1, -1, 1, 0, 0, 0, -1, 0}}
        For Each vertex As Integer In {0, 35}
            For k As Integer = 0 To 7
                Assert.Equal(expected(If(vertex = 0, 0, 1))(k), BitConverter.ToSingle(vertices, vertex * stride + 4 * k))
            Next
        Next

        Dim fileName As String = "rules-test.txt"
        ' Model files are looked up by name under the configured model folder; its backslashes
        ' become the platform's separator so the test file lands where Initialize reads.
        Dim fullName As String = SystemConfiguration.ModelFilePath.Replace("\"c, Path.DirectorySeparatorChar) & fileName
        ' The thread culture is saved so Finally can restore it after the de-DE step.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' A count that is not a number fails Initialize, and so does a count of 2 with only
            ' one data line.
            File.WriteAllText(fullName, "Vertex Count: three" & vbLf & vbLf & "Data:" & vbLf & vbLf & "0 0 0 0 0 0 0 1")
            Assert.False(New Model().Initialize(device, fileName, "seafloor.dds"))
            File.WriteAllText(fullName, "Vertex Count: 2" & vbLf & vbLf & "Data:" & vbLf & vbLf & "0 0 0 0 0 0 0 1")
            Assert.False(New Model().Initialize(device, fileName, "seafloor.dds"))

            ' Areas read decimal points under a culture that writes decimal commas, times 100.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            ' Under de-DE, 0.25 is still read with a decimal point, and area files scale
            ' coordinates by 100, so x becomes 25.
            File.WriteAllText(fullName, "Vertex Count: 3" & vbLf & vbLf & "Data:" & vbLf & vbLf & "0.25 0 0" & vbLf & "0 1 0" & vbLf & "0 0 1")
            Dim area As New UnShaddedAreas()
            Assert.True(area.Initialize(device, fileName, "seafloor.dds"))
            Assert.Equal(25.0F, area.ModelObject(0).x)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            File.Delete(fullName)
        End Try
        ' A missing model file or a missing texture file each makes Initialize return False.
        Assert.False(New Model().Initialize(device, "missing.txt", "seafloor.dds"))
        Assert.False(New Model().Initialize(device, "Cube.txt", "missing.dds"))
        Close(engine)
    End Sub

    <Fact>
    Public Sub ShaderFilesThatDoNotCompileFailInitialize()
        Dim engine As DX11.System.System = StartHost(400, 300)
        Dim device As SharpDX.Direct3D11.Device = engine.Graphics.D3D.Device
        ' The shipped Color.hlsl is read first so Finally can write it back whatever happens.
        Dim shaderFile As String = SystemConfiguration.ShadersFilePath.Replace("\"c, Path.DirectorySeparatorChar) & "Color.hlsl"
        Dim shipped As String = File.ReadAllText(shaderFile)
        Try
            ' Renaming the pixel shader's entry point makes compilation fail, so Initialize
            ' returns False; once the file is restored the same call succeeds again.
            File.WriteAllText(shaderFile, shipped.Replace("ColorPixelShader", "OtherPixelShader"))
            Assert.False(New ColorShader().Initialize(device, IntPtr.Zero))
        Finally
            File.WriteAllText(shaderFile, shipped)
        End Try
        Assert.True(New ColorShader().Initialize(device, IntPtr.Zero))
        Close(engine)
    End Sub

End Class
