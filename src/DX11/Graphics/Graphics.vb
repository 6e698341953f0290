' Owns the Direct3D 11 wrapper, camera, shaders, lights and every drawable buffer list, and turns
' them into one frame of a 3D view with overlays and text. Callers run an Initialize overload or
' the separate Initialize* methods first. They then fill the lists through the
' Initialize*Lines/Areas/Points/Model methods and the Create* methods, which turn 1-based Single
' or Double tables such as DXSelectionLines into vertex pairs. Frame may render a reflection
' texture and then calls Render, which draws every list in a fixed order, or, when RenderForStorys
' is set, splits the lists by the Story* start indices. Text comes from three 1-based tables drawn
' with the nested SharpBatch sprite font, and GDI+ helpers draw lines and text straight onto the
' host control. Clear empties the lists and Shutdown releases everything and leaves the lists
' Nothing; every screen/world conversion uses world×view×projection with viewport 0.
Imports System.Math
Imports Microsoft.VisualBasic.Strings
Imports SharpDX
Imports System.Drawing


Namespace DX11.Graphics
    ''' <summary>
    ''' Implements ICloneable as a shallow copy and IDisposable through the Dispose at the end of
    ''' the class; Shutdown is a second release path that also sets the lists and device objects to
    ''' Nothing.
    ''' </summary>
    Public Class [Graphics] : Implements ICloneable, IDisposable

#Region " Member Variables"
        ' System
        Private _BackGroundColor As Global.System.Drawing.Color

        ''' <summary>
        ''' Supplies the mouse state and mouse mode, the view settings OrthoView and Perspective,
        ''' the configured near and far depths, and the host form or picture box that the render and
        ''' overlay code read.
        ''' </summary>
        Private m_DXSystem As System.System

        ' Direct3D object.
        Private m_D3D As DX11

        ' Camera object.
        Private m_Camera As Camera

        ''' <summary>
        ''' Created by InitializeFloorModel or an Initialize overload; both render paths draw it
        ''' with the light shader unless DoNotShowFloor is set.
        ''' </summary>
        Private m_FloorModel As Model = Nothing

        ' Lighting object.
        Private m_LightShader As LightShader = Nothing
        ''' <summary>
        ''' Draws every entry of m_Models, using the camera's light direction together with the
        ''' SpotLight colours and specular power.
        ''' </summary>
        Private m_SpotLightShader As SpotLightShader = Nothing
        ''' <summary>
        ''' Every Lines and UnShaddedAreas buffer in all render paths goes through this shader, so
        ''' it has to be ready before the first Frame.
        ''' </summary>
        Private m_ColorShader As ColorShader = Nothing


        ' Lighting object.
        Private m_SpotLight As Light

        ' Lighting object.
        Private m_Light As Light

        ' Reflection Object
        Private m_ReflectionShader As ReflectionShader

        ' Texture Object
        Private m_TextureShader As TextureShader

        ' Render Texture
        Private m_RenderTexture As RenderTexture

        ' depth Texture
        Private m_DepthShader As DepthsShaderClass

        ' shadow Texture
        Private m_ShadowShader As ShadowShaderClass

#End Region

#Region " Public Collections"
        ''' <summary>
        ''' Callers can change these public lists directly. Each entry owns device buffers that
        ''' Clear, Shutdown or Dispose release, so an entry removed by hand also needs its own
        ''' Shutdown call.
        ''' </summary>
        Public m_Models As List(Of Model)
        Public m_Lines As List(Of Lines)
        ''' <summary>
        ''' The line lists stay separate because each one is drawn at its own step of Render, and
        ''' several have their own Clear* and Create* methods that rebuild only that list.
        ''' </summary>
        Public m_FrameLines As List(Of Lines)
        Public m_BoundingBoxLines As List(Of Lines)


        ''' <summary>
        ''' Grid lines are drawn every frame in Render, but in story mode only during the last story
        ''' pass.
        ''' </summary>
        Public m_GridLines As List(Of Lines)
        ''' <summary>
        ''' Each DXAddOneTempLine call adds one buffer here; ClearTempLinesAndTexts empties the list
        ''' along with the temp text table.
        ''' </summary>
        Public m_TempLines As List(Of Lines)
        ''' <summary>
        ''' Legend lines, like legend areas, are skipped while DoingPanOrRotate returns True.
        ''' </summary>
        Public m_LegendLines As List(Of Lines)
        ''' <summary>
        ''' Handle and selection lines are drawn after the scene with an identity world matrix, by
        ''' RenderTempHandleLines and RenderSelection.
        ''' </summary>
        Public m_TempHandleLines As List(Of Lines)
        Public m_SelectionLines As List(Of Lines)

        ''' <summary>
        ''' Filled areas are drawn with the color shader under a depth bias: areas use 2000 in
        ''' Render and 200 in RenderStorys, and frame areas use 0 in both.
        ''' </summary>
        Public m_UnShaddedAreas As List(Of UnShaddedAreas)
        Public m_UnShaddedFrameAreas As List(Of UnShaddedAreas)
        Public m_UnShaddedLegendAreas As List(Of UnShaddedAreas)
        ''' <summary>
        ''' Points buffers go through the light shader and are drawn only when their IndexCount is
        ''' above 6.
        ''' </summary>
        Public m_Points As List(Of Points)

#End Region

#Region " Properties "

        ''' <summary>
        ''' Read on every clear and divided by 255 per channel, so White clears to (1, 1, 1, 1) and
        ''' a channel of 128 gives about 0.502.
        ''' </summary>
        Public Property BackGroundColor() As Global.System.Drawing.Color
            Get
                Return _BackGroundColor
            End Get

            Set(ByVal value As Global.System.Drawing.Color)
                _BackGroundColor = value
            End Set
        End Property

        ''' <summary>
        ''' Set only by the constructor; the render, overlay and GDI+ code reach host settings
        ''' through it.
        ''' </summary>
        ReadOnly Property DXSystem() As System.System
            Get
                Return m_DXSystem
            End Get
        End Property

        ''' <summary>
        ''' Every Initialize overload and InitializeD3D store a new DX11 here. Shaders, buffers,
        ''' text and projections all reach the device, its context, matrices and viewports through
        ''' this object.
        ''' </summary>
        Public Property D3D() As DX11
            Get
                Return m_D3D
            End Get
            Set(ByVal value As DX11)
                m_D3D = value
            End Set
        End Property

        ''' <summary>
        ''' InitializeCamera and the Initialize overloads create the camera. The render, projection
        ''' and depth-limit code read its view matrix, position and focus.
        ''' </summary>
        Public Property Camera() As Camera
            Get
                Return m_Camera
            End Get
            Set(value As Camera)
                m_Camera = value
            End Set
        End Property

        Public Property FloorModel() As Model
            Get
                Return m_FloorModel
            End Get
            Set(value As Model)
                m_FloorModel = value
            End Set
        End Property

        Public Property LightShader() As LightShader
            Get
                Return m_LightShader
            End Get
            Set(value As LightShader)
                m_LightShader = value
            End Set
        End Property

        Public Property SpotLightShader() As SpotLightShader
            Get
                Return m_SpotLightShader
            End Get
            Set(value As SpotLightShader)
                m_SpotLightShader = value
            End Set
        End Property


        Public Property ColorShader() As ColorShader
            Get
                Return m_ColorShader
            End Get
            Set(value As ColorShader)
                m_ColorShader = value
            End Set
        End Property

        Public Property SpotLight() As Light
            Get
                Return m_SpotLight
            End Get
            Set(value As Light)
                m_SpotLight = value
            End Set
        End Property

        Public Property Light() As Light
            Get
                Return m_Light
            End Get
            Set(value As Light)
                m_Light = value
            End Set
        End Property

        Public Property ReflectionShader() As ReflectionShader
            Get
                Return m_ReflectionShader
            End Get
            Set(value As ReflectionShader)
                m_ReflectionShader = value
            End Set
        End Property

        Public Property TextureShader() As TextureShader

            Get
                Return m_TextureShader
            End Get
            Set(value As TextureShader)
                m_TextureShader = value
            End Set
        End Property


        Public Property RenderTexture() As RenderTexture
            Get
                Return m_RenderTexture
            End Get
            Set(value As RenderTexture)
                m_RenderTexture = value
            End Set
        End Property

        Public Property DepthShader() As DepthsShaderClass
            Get
                Return m_DepthShader
            End Get
            Set(value As DepthsShaderClass)
                m_DepthShader = value
            End Set
        End Property

        Public Property ShadowShader() As ShadowShaderClass
            Get
                Return m_ShadowShader
            End Get
            Set(value As ShadowShaderClass)
                m_ShadowShader = value
            End Set
        End Property


        ''' <summary>
        ''' Default property, so an instance can be indexed directly as g(i) to reach m_Models(i).
        ''' An index outside the list throws from the list.
        ''' </summary>
        Default Public Property Models(ByVal index As Int32) As Model
            Get
                Return m_Models(index)
            End Get
            Set(ByVal value As Model)
                m_Models(index) = value
            End Set
        End Property

        ''' <summary>
        ''' These indexed wrappers read or replace one list entry. Replacing an entry does not shut
        ''' down the entry it replaces.
        ''' </summary>
        Public Property Lines(ByVal index As Int32) As Lines
            Get
                Return m_Lines(index)
            End Get
            Set(ByVal value As Lines)
                m_Lines(index) = value
            End Set
        End Property
        Public Property FrameLines(ByVal index As Int32) As Lines
            Get
                Return m_FrameLines(index)
            End Get
            Set(ByVal value As Lines)
                m_FrameLines(index) = value
            End Set
        End Property
        Public Property BoundingBoxLines(ByVal index As Int32) As Lines
            Get
                Return m_BoundingBoxLines(index)
            End Get
            Set(ByVal value As Lines)
                m_BoundingBoxLines(index) = value
            End Set
        End Property
        Public Property GridLines(ByVal index As Int32) As Lines
            Get
                Return m_GridLines(index)
            End Get
            Set(ByVal value As Lines)
                m_GridLines(index) = value
            End Set
        End Property
        Public Property TempLines(ByVal index As Int32) As Lines
            Get
                Return m_TempLines(index)
            End Get
            Set(ByVal value As Lines)
                m_TempLines(index) = value
            End Set
        End Property
        Public Property LegendLines(ByVal index As Int32) As Lines
            Get
                Return m_LegendLines(index)
            End Get
            Set(ByVal value As Lines)
                m_LegendLines(index) = value
            End Set
        End Property
        Public Property TempHandleLines(ByVal index As Int32) As Lines
            Get
                Return m_TempHandleLines(index)
            End Get
            Set(ByVal value As Lines)
                m_TempHandleLines(index) = value
            End Set
        End Property
        Public Property SelectionLines(ByVal index As Int32) As Lines
            Get
                Return m_SelectionLines(index)
            End Get
            Set(ByVal value As Lines)
                m_SelectionLines(index) = value
            End Set
        End Property
        Public Property UnShaddedAreas(ByVal index As Int32) As UnShaddedAreas
            Get
                Return m_UnShaddedAreas(index)
            End Get
            Set(ByVal value As UnShaddedAreas)
                m_UnShaddedAreas(index) = value
            End Set
        End Property
        Public Property UnShaddedFrameAreas(ByVal index As Int32) As UnShaddedAreas
            Get
                Return m_UnShaddedFrameAreas(index)
            End Get
            Set(ByVal value As UnShaddedAreas)
                m_UnShaddedFrameAreas(index) = value
            End Set
        End Property
        Public Property UnShaddedLegendAreas(ByVal index As Int32) As UnShaddedAreas
            Get
                Return m_UnShaddedLegendAreas(index)
            End Get
            Set(ByVal value As UnShaddedAreas)
                m_UnShaddedLegendAreas(index) = value
            End Set
        End Property
        Public Property Points(ByVal index As Int32) As Points
            Get
                Return m_Points(index)
            End Get
            Set(ByVal value As Points)
                m_Points(index) = value
            End Set
        End Property

        ''' <summary>
        ''' When True, both render paths skip the floor model entirely.
        ''' </summary>
        Public Property DoNotShowFloor() As Boolean
        ''' <summary>
        ''' When False, Frame renders the reflection texture before the scene; both Initialize
        ''' overloads reset it to False.
        ''' </summary>
        Public Property DoNotShowTexture() As Boolean
        Public Property ToolIsDrawing() As Boolean

        ''' <summary>
        ''' Created on first use by CreateFontBatch, from RenderFont or MeasureString, and disposed
        ''' by Shutdown or Dispose.
        ''' </summary>
        Public Property FontBatch As SharpBatch
#End Region


        ''' <summary>
        ''' Wraps a SharpDX Toolkit GraphicsDevice, SpriteBatch and SpriteFont built over an
        ''' existing Direct3D 11 device, so text can be drawn into the same frame as the 3D scene.
        ''' </summary>
        Public Class SharpBatch : Implements IDisposable
            Private disposedValue As Boolean ' To detect redundant calls
            Public Property GrapDevice As SharpDX.Toolkit.Graphics.GraphicsDevice
            Public Property SharpDevice As SharpDX.Direct3D11.Device
            Public Property SharpDeviceContext As SharpDX.Direct3D11.DeviceContext
            Public Property font As SharpDX.Toolkit.Graphics.SpriteFont
            Public Property Batch As SharpDX.Toolkit.Graphics.SpriteBatch

            ' IDisposable
            Protected Overridable Sub Dispose(disposing As Boolean)
                ' The disposed flag is only recorded here; the resources themselves are released
                ' in the public Dispose.
                If Not Me.disposedValue Then
                End If
                Me.disposedValue = True
            End Sub

#Region " IDisposable Support "

            ''' <summary>
            ''' Releases the font, batch, device, Toolkit device and context in that order and sets
            ''' each to Nothing, so a second call finds nothing left to release. SharpDevice and
            ''' SharpDeviceContext are the instances given to New, so disposing them here acts on
            ''' the objects the caller passed in.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)

                If font IsNot Nothing Then
                    font.Dispose()
                    font = Nothing
                End If

                If Batch IsNot Nothing Then
                    Batch.Dispose()
                    Batch = Nothing
                End If
                If SharpDevice IsNot Nothing Then
                    SharpDevice.Dispose()
                    SharpDevice = Nothing
                End If
                If GrapDevice IsNot Nothing Then
                    GrapDevice.Dispose()
                    GrapDevice = Nothing
                End If
                If SharpDeviceContext IsNot Nothing Then
                    SharpDeviceContext.Dispose()
                    SharpDeviceContext = Nothing
                End If


                GC.SuppressFinalize(Me)
            End Sub

#End Region

            ''' <summary>
            ''' Wraps the given device in a Toolkit GraphicsDevice and copies the context's current
            ''' viewports into it, so sprite positions map to the same pixels as the 3D scene. It
            ''' then creates a batch with a capacity argument of 2048 and loads the font file; a
            ''' missing or bad font file makes SpriteFont.Load fail.
            ''' </summary>
            Public Sub New(ByVal dev As SharpDX.Direct3D11.Device, devContext As SharpDX.Direct3D11.DeviceContext, filename As String)

                SharpDevice = dev
                SharpDeviceContext = devContext

                GrapDevice = SharpDX.Toolkit.Graphics.GraphicsDevice.[New](dev)
                GrapDevice.SetViewports(devContext.Rasterizer.GetViewports)

                Batch = New SharpDX.Toolkit.Graphics.SpriteBatch(GrapDevice, 2048)
                ' Load the font
                font = SharpDX.Toolkit.Graphics.SpriteFont.Load(GrapDevice, filename)
            End Sub

            ''' <summary>
            ''' Sorts sprites back to front; the five Nothing arguments leave the batch's own
            ''' default states and effect in use.
            ''' </summary>
            Public Sub Begin()
                Batch.Begin(SharpDX.Toolkit.Graphics.SpriteSortMode.BackToFront, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Sub
            Public Sub [End]()
                Batch.[End]()
            End Sub
            ''' <summary>
            ''' Copies the context viewports again. RenderFont calls this before every Begin, so the
            ''' text follows a viewport that has changed since the batch was made.
            ''' </summary>
            Public Sub [Resize]()
                GrapDevice.SetViewports(SharpDeviceContext.Rasterizer.GetViewports)
            End Sub

            ''' <summary>
            ''' Draws at full scale in black; x and y are the pixel position of the text's top-left
            ''' corner.
            ''' </summary>
            Public Sub DrawString(text As String, x As Integer, y As Integer)
                Batch.DrawString(font, text, New Vector2(x, y), Global.SharpDX.Color.Black)
            End Sub
            Public Sub DrawString(text As String, x As Integer, y As Integer, Color As Global.SharpDX.Color)
                Batch.DrawString(font, text, New Vector2(x, y), Color)
            End Sub

            ''' <summary>
            ''' Rotates by Angle radians about the text's top-left corner, because the origin is (0,
            ''' 0), and scales both axes by Size, so Size 0.7 draws at 70% of the font's size.
            ''' </summary>
            Public Sub DrawString(text As String, x As Integer, y As Integer, Color As Global.SharpDX.Color, Angle As Single, Size As Single)
                Dim Pointer As Vector2 = New Vector2(x, y)
                Dim Origin As Vector2 = New Vector2(0, 0)
                Dim sxScale As Vector2 = New Vector2(Size, Size)
                Batch.DrawString(font, text, Pointer, Color, Angle, Origin, sxScale, SharpDX.Toolkit.Graphics.SpriteEffects.None, 0)
            End Sub

            ''' <summary>
            ''' Measures at scale 1, so callers multiply the result by the scale they later pass to
            ''' DrawString.
            ''' </summary>
            Function MeasureString(Instring As String) As Vector2
                Return font.MeasureString(Instring)

            End Function

        End Class

#Region " Initialization "

        ''' <summary>
        ''' Creates every list empty, so the Initialize* and Create* methods can append at once; the
        ''' device objects come later from Initialize or InitializeD3D.
        ''' </summary>
        Public Sub New(ByVal inDXSystem As System.System)
            m_DXSystem = inDXSystem
            m_Models = New List(Of Model)
            m_Lines = New List(Of Lines)
            m_FrameLines = New List(Of Lines)
            m_GridLines = New List(Of Lines)
            m_TempLines = New List(Of Lines)
            m_BoundingBoxLines = New List(Of Lines)
            m_LegendLines = New List(Of Lines)
            m_SelectionLines = New List(Of Lines)


            m_Points = New List(Of Points)

            m_TempHandleLines = New List(Of Lines)

            m_UnShaddedAreas = New List(Of UnShaddedAreas)
            m_UnShaddedFrameAreas = New List(Of UnShaddedAreas)
            m_UnShaddedLegendAreas = New List(Of UnShaddedAreas)

            Me.BackGroundColor = Global.System.Drawing.Color.White

        End Sub


        ''' <summary>
        ''' Creates only the DX11 object and passes inString on ByRef. Any exception, including one
        ''' thrown inside DX11.Initialize, is shown in a message box and returned as False.
        ''' </summary>
        Public Function InitializeD3D(ByVal configuration As System.SystemConfiguration, _
                                ByVal windowHandle As IntPtr, ByRef inString() As String) As Boolean

            ' Create the Direct3D object.
            Try
                m_D3D = New DX11()
                If m_D3D.Initialize(configuration, windowHandle, inString) = False Then
                    Return False
                End If
                Return True
            Catch ex As Exception
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize Direct3D" & vbLf _
                    & "Error is '" & ex.Message & "'!" & vbCrLf & ex.StackTrace & vbCrLf & ex.Source)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Creates a new camera, sets its eye and focus, and only then calls
        ''' SetZoomAllFocusAndPosition, after both are in place. It returns True in every case.
        ''' </summary>
        Public Function InitializeCamera(ByVal Eyex As Single, ByVal EyeY As Single, ByVal EyeZ As Single, ByVal FocusX As Single, ByVal FocusY As Single, ByVal FocusZ As Single) As Boolean
            ' Create the camera object.
            Me.Camera = New Camera()

            ' Set the initial position and rotation of the camera.
            Me.Camera.SetPosition(Eyex, EyeY, EyeZ)
            Me.Camera.SetFocus(FocusX, FocusY, FocusZ)
            Me.Camera.SetZoomAllFocusAndPosition()
            Return True
        End Function

        ''' <summary>
        ''' Appends one Model before checking anything, so every call, even with an empty array or
        ''' on failure, grows m_Models by exactly one. The texture is the given bitmap when there is
        ''' one, otherwise the concrete or the steel resource, chosen by IsConcrete.
        ''' </summary>
        Public Function InitializeOneModel(ByVal inModel() As Model.ModelFormat, ByVal IsConcrete As Boolean, ByVal inbmp As Global.System.Drawing.Bitmap) As Boolean

            m_Models.Add(New Model)
            Dim mCube As Model = m_Models(m_Models.Count - 1)
            ' An empty vertex array leaves the appended model uninitialized and still reports
            ' success.
            If inModel.Count() = 0 Then
                Return True
            End If

            If inbmp Is Nothing Then
                If IsConcrete Then

                    ' Initialize the model object.
                    If mCube.Initialize(Me.D3D.Device, inModel, "seafloor.dds", My.Resources.conc) = False Then
                        Global.System.Windows.Forms.MessageBox.Show("Could not initialize the model object.")
                        Return False
                    End If
                Else
                    ' Initialize the model object.
                    If mCube.Initialize(Me.D3D.Device, inModel, "seafloor.dds", My.Resources.Steel) = False Then
                        Global.System.Windows.Forms.MessageBox.Show("Could not initialize the model2 object.")
                        Return False
                    End If
                End If
            Else
                ' Initialize the model object.
                If mCube.Initialize(Me.D3D.Device, inModel, "seafloor.dds", inbmp) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the model2 object.")
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Builds a new floor Model from the vertex array and bitmap and stores it in FloorModel; a
        ''' failure shows a message and returns False.
        ''' </summary>
        Public Function InitializeFloorModel(ByVal inModel() As Model.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            ' Create the model object.
            Me.FloorModel = New Model()

            ' Initialize the model object.
            If Me.FloorModel.Initialize(Me.D3D.Device, inModel, "seafloor.dds", inBMP) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the floor model object.")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Appends one Lines entry per call; an empty input array leaves that entry uninitialized
        ''' and returns True, so the list still grows by one.
        ''' </summary>
        Public Function InitializeLines(ByVal inLines() As Lines.ModelFormat, ByVal inBMP As Bitmap) As Boolean

            m_Lines.Add(New Lines)
            Dim mLine As Lines = m_Lines(m_Lines.Count - 1)
            If inLines.Count = 0 Then
                Return True
            Else
                If mLine.Initialize(Me.D3D.Device, inLines, "seafloor.dds", inBMP) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the lines object.")
                    Return False
                End If
                Return True
            End If
        End Function
        Public Function InitializeFrameLines(ByVal inLines() As Lines.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            m_FrameLines.Add(New Lines)
            Dim mLine As Lines = m_FrameLines(m_FrameLines.Count - 1)
            If inLines.Count = 0 Then
                Return True
            Else
                If mLine.Initialize(Me.D3D.Device, inLines, "seafloor.dds", inBMP) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the lines object.")
                    Return False
                End If
                Return True
            End If
        End Function

        Public Function InitializeGridLines(ByVal inLines() As Lines.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            m_GridLines.Add(New Lines)
            Dim mLine As Lines = m_GridLines(m_GridLines.Count - 1)
            If inLines.Count = 0 Then
                Return True
            Else
                ' Initialize the model object.
                If mLine.Initialize(Me.D3D.Device, inLines, "seafloor.dds", inBMP) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the lines object.")
                    Return False
                End If
                Return True
            End If
        End Function

        ''' <summary>
        ''' Unlike InitializeLines, this method and the ones after it pass the array to Initialize
        ''' even when it is empty.
        ''' </summary>
        Public Function InitializeTempLines(ByVal inLines() As Lines.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            m_TempLines.Add(New Lines)
            Dim mLine As Lines = m_TempLines(m_TempLines.Count - 1)
            ' Initialize the model object.
            If mLine.Initialize(Me.D3D.Device, inLines, "seafloor.dds", inBMP) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the lines object.")
                Return False
            End If
            Return True
        End Function

        Public Function InitializeBoundingBoxLines(ByVal inLines() As Lines.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            m_BoundingBoxLines.Add(New Lines)
            Dim mLine As Lines = m_BoundingBoxLines(m_BoundingBoxLines.Count - 1)
            ' Initialize the model object.
            If mLine.Initialize(Me.D3D.Device, inLines, "seafloor.dds", inBMP) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the lines object.")
                Return False
            End If
            Return True
        End Function

        Public Function InitializeLegendLines(ByVal inLines() As Lines.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            m_LegendLines.Add(New Lines)
            Dim mLine As Lines = m_LegendLines(m_LegendLines.Count - 1)
            ' Initialize the model object.
            If mLine.Initialize(Me.D3D.Device, inLines, "seafloor.dds", inBMP) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the lines object.")
                Return False
            End If
            Return True
        End Function

        Public Function InitializeTempHandleLines(ByVal inLines() As Lines.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            m_TempHandleLines.Add(New Lines)
            Dim mLine As Lines = m_TempHandleLines(m_TempHandleLines.Count - 1)
            ' Initialize the model object.
            If mLine.Initialize(Me.D3D.Device, inLines, "seafloor.dds", inBMP) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the lines object.")
                Return False
            End If
            Return True
        End Function

        Public Function InitializeSelectionLines(ByVal inLines() As Lines.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            m_SelectionLines.Add(New Lines)
            Dim mLine As Lines = m_SelectionLines(m_SelectionLines.Count - 1)
            ' Initialize the model object.
            If mLine.Initialize(Me.D3D.Device, inLines, "seafloor.dds", inBMP) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the lines object.")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Builds one Points buffer per call with the light-shader texture taken from the bitmap
        ''' argument.
        ''' </summary>
        Public Function InitializePoints(ByVal inPoints() As Points.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            m_Points.Add(New Points)
            Dim mPoints As Points = m_Points(m_Points.Count - 1)

            ' Initialize the model object.
            If mPoints.Initialize(Me.D3D.Device, inPoints, "seafloor.dds", inBMP) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the points object.")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Same append-then-initialize pattern for filled areas; empty input appends an
        ''' uninitialized entry and returns True.
        ''' </summary>
        Public Function InitializeUnShaddedAreas(ByVal inUnShaddedAreas() As UnShaddedAreas.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            m_UnShaddedAreas.Add(New UnShaddedAreas)
            Dim mUnShaddedAreas As UnShaddedAreas = m_UnShaddedAreas(m_UnShaddedAreas.Count - 1)
            If inUnShaddedAreas.Count = 0 Then
                Return True
            Else
                ' Initialize the model object.
                If mUnShaddedAreas.Initialize(Me.D3D.Device, inUnShaddedAreas, "seafloor.dds", inBMP) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the lines object.")
                    Return False
                End If
                Return True
            End If
        End Function

        Public Function InitializeUnShaddedFrameAreas(ByVal inUnShaddedFrameAreas() As UnShaddedAreas.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            m_UnShaddedFrameAreas.Add(New UnShaddedAreas)
            Dim mUnShaddedFrameAreas As UnShaddedAreas = m_UnShaddedFrameAreas(m_UnShaddedFrameAreas.Count - 1)
            If inUnShaddedFrameAreas.Count = 0 Then
                Return True
            Else
                ' Initialize the model object.
                If mUnShaddedFrameAreas.Initialize(Me.D3D.Device, inUnShaddedFrameAreas, "seafloor.dds", inBMP) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the lines object.")
                    Return False
                End If
                Return True
            End If
        End Function

        Public Function InitializeUnShaddedLegendAreas(ByVal inUnShaddedLegendAreas() As UnShaddedAreas.ModelFormat, ByVal inBMP As Bitmap) As Boolean
            m_UnShaddedLegendAreas.Add(New UnShaddedAreas)
            Dim mUnShaddedLegendAreas As UnShaddedAreas = m_UnShaddedLegendAreas(m_UnShaddedLegendAreas.Count - 1)
            If inUnShaddedLegendAreas.Count = 0 Then
                Return True
            Else
                ' Initialize the model object.
                If mUnShaddedLegendAreas.Initialize(Me.D3D.Device, inUnShaddedLegendAreas, "seafloor.dds", inBMP) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the lines object.")
                    Return False
                End If
                Return True
            End If
        End Function

        ''' <summary>
        ''' Each Initialize*Shader method creates a new shader, initializes it against D3D.Device
        ''' and reports failure with a message box and False, so D3D must already exist.
        ''' </summary>
        Public Function InitializeLightShader(ByVal windowHandle As IntPtr) As Boolean
            m_LightShader = New LightShader()
            ' Initialize the light shader object.
            If Me.LightShader.Initialize(D3D.Device, windowHandle) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the light shader object.")
                Return False
            End If
            Return True
        End Function
        Public Function InitializeSpotLightShader(ByVal windowHandle As IntPtr) As Boolean
            m_SpotLightShader = New SpotLightShader()
            ' Initialize the light shader object.
            If Me.SpotLightShader.Initialize(D3D.Device, windowHandle) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the spot light shader object.")
                Return False
            End If
            Return True
        End Function

        Public Function InitializeColorShader(ByVal windowHandle As IntPtr) As Boolean
            Me.m_ColorShader = New ColorShader()
            If Me.ColorShader.Initialize(D3D.Device, windowHandle) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the color shader object.")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Sets up the directional light used for points and the floor: 0.35 grey ambient, white
        ''' diffuse and specular, direction (1, 1, -1) and specular power 32.
        ''' </summary>
        Public Function InitializeLight() As Boolean
            m_Light = New Light()
            Me.Light.SetAmbientColor(0.35F, 0.35F, 0.35F, 1.0F)
            Me.Light.SetDiffuseColor(1.0F, 1.0F, 1.0F, 1.0F)
            Me.Light.SetDirection(1.0F, 1.0F, -1.0F)
            Me.Light.SetSpecularColor(1.0F, 1.0F, 1.0F, 1.0F)
            Me.Light.SetSpecularPower(32.0F)
            Return True
        End Function
        ''' <summary>
        ''' Same values as InitializeLight, plus a cutoff and exponent of 10 for the spot light.
        ''' </summary>
        Public Function InitializeSpotLight() As Boolean
            m_SpotLight = New Light()
            Me.SpotLight.SetAmbientColor(0.35F, 0.35F, 0.35F, 1.0F)
            Me.SpotLight.SetDiffuseColor(1.0F, 1.0F, 1.0F, 1.0F)
            Me.SpotLight.SetDirection(1.0F, 1.0F, -1.0F)
            Me.SpotLight.SetSpecularColor(1.0F, 1.0F, 1.0F, 1.0F)
            Me.SpotLight.SetSpecularPower(32.0F)
            Me.SpotLight.SetCutoff(10)
            Me.SpotLight.setExponent(10)
            Return True
        End Function

        Public Function InitializeTextureShader(ByVal windowHandle As IntPtr) As Boolean
            m_TextureShader = New TextureShader()
            If Me.TextureShader.Initialize(D3D.Device, windowHandle) = False Then
                MsgBox("Could not initialize the texture shader object.")
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' The texture size comes from width and height; windowHandle is not passed on.
        ''' </summary>
        Public Function InitializeRenderTexture(ByVal windowHandle As IntPtr, ByVal width As Integer, ByVal height As Integer) As Boolean
            m_RenderTexture = New RenderTexture()
            If Me.RenderTexture.Initialize(D3D.Device, width, height) = False Then
                MsgBox("Could not initialize the Render texture shader object.")
                Return False
            End If
            Return True
        End Function

        Public Function InitializeReflectionShader(ByVal windowHandle As IntPtr) As Boolean
            m_ReflectionShader = New ReflectionShader()
            ' Initialize the reflection shader object.
            If Me.ReflectionShader.Initialize(D3D.Device, windowHandle) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the reflection shader object.")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Creates the depth shader that Shutdown and Dispose later release.
        ''' </summary>
        Public Function InitializeDepthShader(ByVal windowHandle As IntPtr) As Boolean
            m_DepthShader = New DepthsShaderClass()
            If DepthShader.Initialize(D3D.Device, windowHandle) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the depth shader object.")
            End If
            Return True
        End Function

        Public Function InitializeShadowShader(ByVal windowHandle As IntPtr) As Boolean
            m_ShadowShader = New ShadowShaderClass()
            If ShadowShader.Initialize(D3D.Device, windowHandle) = False Then
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize the shadow shader object.")
            End If
            Return True
        End Function

        ''' <summary>
        ''' Full set-up: a new DX11, a camera at (0, 0, -10) looking toward +Z, emptied buffer
        ''' lists, rebuilt shaders, default lights, a render texture the size of the configuration,
        ''' and new text tables. Shaders and the floor that already exist are shut down before they
        ''' are replaced, so calling it again on a live instance rebuilds them. Any exception is
        ''' caught, shown in a message box and returned as False.
        ''' </summary>
        Public Function Initialize(ByVal configuration As System.SystemConfiguration, _
                                ByVal windowHandle As IntPtr, ByRef inString() As String) As Boolean

            ' Create the Direct3D object.
            Try
                m_D3D = New DX11()
                If m_D3D.Initialize(configuration, windowHandle, inString) = False Then
                    Return False
                End If
                ' Create the camera object.
                Me.Camera = New Camera()

                ' Set the initial position and rotation of the camera.
                Me.Camera.SetPosition(0.0F, 0.0F, -10.0F)
                Me.Camera.SetFocus(0.0F, 0.0F, 1.0F)

                ' Create the model object.
                Dim mCube As Model = New Model()

                ' The cube is added and loaded from Cube.txt, and the loops below then shut down
                ' and clear every list, this cube included, so the method ends with all of these
                ' lists empty.
                m_Models.Add(mCube)


                ' Initialize the model object.
                If mCube.Initialize(Me.D3D.Device, "Cube.txt", "seafloor.dds") = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the model object.")
                    Return False
                End If

                ' m_TempHandleLines and m_SelectionLines are not reset here; their own Clear*
                ' methods empty them.
                For Each m As Model In Me.m_Models
                    m.Shutdown()
                Next
                m_Models.Clear()
                For Each m As Lines In Me.m_Lines
                    m.Shutdown()
                Next
                m_Lines.Clear()
                For Each m As Lines In Me.m_FrameLines
                    m.Shutdown()
                Next
                m_FrameLines.Clear()
                For Each m As Lines In Me.m_BoundingBoxLines
                    m.Shutdown()
                Next
                m_BoundingBoxLines.Clear()
                For Each m As Lines In Me.m_TempLines
                    m.Shutdown()
                Next
                m_TempLines.Clear()
                For Each m As Lines In Me.m_LegendLines
                    m.Shutdown()
                Next
                m_LegendLines.Clear()
                For Each m As Lines In Me.m_GridLines
                    m.Shutdown()
                Next
                m_GridLines.Clear()

                For Each m As Points In Me.m_Points
                    m.Shutdown()
                Next
                m_Points.Clear()

                For Each m As UnShaddedAreas In Me.m_UnShaddedAreas
                    m.Shutdown()
                Next
                m_UnShaddedAreas.Clear()
                For Each m As UnShaddedAreas In Me.m_UnShaddedFrameAreas
                    m.Shutdown()
                Next
                m_UnShaddedFrameAreas.Clear()
                For Each m As UnShaddedAreas In Me.m_UnShaddedLegendAreas
                    m.Shutdown()
                Next
                m_UnShaddedLegendAreas.Clear()

                ' The color shader is only created here, after the old one is shut down; its
                ' Initialize call is made by InitializeColorShader.
                If Me.m_ColorShader IsNot Nothing Then Me.m_ColorShader.Shuddown()
                Me.m_ColorShader = New ColorShader()

                ' Create the light shader object.
                If Me.LightShader Is Nothing Then
                    ' An existing shader is shut down before it is replaced. The spot light,
                    ' texture and reflection shaders, the render texture and the floor follow the
                    ' same pattern.
                    Me.m_LightShader = New LightShader()
                Else
                    Me.LightShader.Shuddown()
                    m_LightShader = New LightShader
                End If

                ' Initialize the light shader object.
                If Me.LightShader.Initialize(D3D.Device, windowHandle) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the light shader object.")
                    Return False
                End If
                ' Create the spot light shader object.
                If Me.SpotLightShader Is Nothing Then
                    Me.m_SpotLightShader = New SpotLightShader()
                Else
                    Me.SpotLightShader.Shuddown()
                    m_SpotLightShader = New SpotLightShader
                End If

                ' Initialize the spot light shader object.
                If Me.SpotLightShader.Initialize(D3D.Device, windowHandle) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the spot light shader object.")
                    Return False
                End If
                ' Create the light object.
                If Me.Light Is Nothing Then
                    ' An existing light object is kept; only its values are set again.
                    Me.m_Light = New Light()
                End If

                '' Initialize the light object.
                Me.Light.SetAmbientColor(0.15F, 0.15F, 0.15F, 1.0F)
                ' These defaults differ from InitializeLight: ambient 0.15 and direction (0, 0,
                ' 1), along +Z like the camera's starting view.
                Me.Light.SetDiffuseColor(1.0F, 1.0F, 1.0F, 1.0F)
                Me.Light.SetDirection(0.0F, 0.0F, 1.0F)
                Me.Light.SetSpecularColor(1.0F, 1.0F, 1.0F, 1.0F)
                Me.Light.SetSpecularPower(32.0F)

                ' Create the spotlight object.
                If Me.SpotLight Is Nothing Then
                    Me.m_SpotLight = New Light()
                End If

                ' Initialize the spot light object.
                m_SpotLight.SetAmbientColor(0.15F, 0.15F, 0.15F, 1.0F)
                ' Spot light colours are at half strength. Render gives the spot light shader
                ' Camera.LightDirection instead of this direction, and only the colours and
                ' specular power reach that shader.
                m_SpotLight.SetDiffuseColor(0.5F, 0.5F, 0.5F, 0.5F)
                m_SpotLight.SetDirection(0.0F, 0.0F, 1.0F)
                m_SpotLight.SetSpecularColor(0.5F, 0.5F, 0.5F, 0.5F)
                m_SpotLight.SetSpecularPower(32.0F)
                m_SpotLight.SetCutoff(10)
                m_SpotLight.setExponent(10)

                ' Create the texture shader object.
                If Me.TextureShader Is Nothing Then
                    Me.m_TextureShader = New TextureShader()
                Else
                    Me.TextureShader.Shuddown()
                    m_TextureShader = New TextureShader
                End If
                ' A texture shader or render texture failure shows a message but initialization
                ' goes on, unlike failures of the light, spot light, floor and reflection steps,
                ' which return False.
                If Me.TextureShader.Initialize(D3D.Device, windowHandle) = False Then
                    MsgBox("Could not initialize the texture shader object.")

                End If
                ' Create the render texture shader object.
                If Me.RenderTexture Is Nothing Then
                    Me.m_RenderTexture = New RenderTexture()
                Else
                    Me.RenderTexture.Shutdown()
                    m_RenderTexture = New RenderTexture
                End If
                ' The render texture takes the configured width and height.
                If Me.RenderTexture.Initialize(D3D.Device, configuration.Width, configuration.Height) = False Then
                    MsgBox("Could not initialize the Render texture shader object.")
                End If


                ' Create the floor model object.
                If Me.FloorModel Is Nothing Then
                    ' Here the floor is loaded from floor.txt with blue01.dds, whereas
                    ' InitializeFloorModel builds it from vertex data.
                    Me.m_FloorModel = New Model()
                Else
                    Me.FloorModel.Shutdown()
                    m_FloorModel = New Model
                End If

                ' Initialize the floor model object.
                If Me.FloorModel.Initialize(Me.D3D.Device, _
                    "floor.txt", "blue01.dds") = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the floor model object.")
                    Return False
                End If

                ' Create the reflection shader object.
                If Me.ReflectionShader Is Nothing Then
                    Me.m_ReflectionShader = New ReflectionShader()
                Else
                    Me.ReflectionShader.Shuddown()
                    m_ReflectionShader = New ReflectionShader
                End If

                ' Initialize the reflection shader object.
                If Me.ReflectionShader.Initialize(Me.D3D.Device, windowHandle) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the reflection shader object.")
                    Return False
                End If

                Me.DoNotShowTexture = False

                ' Recreating the text tables with upper bound 0 lets the Add methods' UBound test
                ' grow them on the first add. The legend table is not recreated here, so
                ' ClearDXLegendTextData has to run before DXAddOneLegendText, because UBound of an
                ' array that is Nothing throws.
                ClearDXTextData()
                ClearDXTempTextData()

                GC.Collect()

                Return True
            Catch ex As Exception
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize Direct3D" & vbLf _
                    & "Error is '" & ex.Message & "'!" & vbCrLf & ex.StackTrace & vbCrLf & ex.Source)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Same steps as the other overload, except that DoMultiSampling is passed to
        ''' DX11.Initialize; a change to one overload needs the same change in the other.
        ''' </summary>
        Public Function Initialize(ByVal configuration As System.SystemConfiguration, _
                      ByVal windowHandle As IntPtr, ByRef inString() As String, ByVal DoMultiSampling As Boolean) As Boolean

            ' Create the Direct3D object.
            Try
                m_D3D = New DX11()
                If m_D3D.Initialize(configuration, windowHandle, inString, DoMultiSampling) = False Then
                    Return False
                End If
                ' Create the camera object.
                Me.Camera = New Camera()

                ' Set the initial position and rotation of the camera.
                Me.Camera.SetPosition(0.0F, 0.0F, -10.0F)
                Me.Camera.SetFocus(0.0F, 0.0F, 1.0F)

                ' Create the model object.
                Dim mCube As Model = New Model()

                m_Models.Add(mCube)


                ' Initialize the model object.
                If mCube.Initialize(Me.D3D.Device, "Cube.txt", "seafloor.dds") = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the model object.")
                    Return False
                End If

                For Each m As Model In Me.m_Models
                    m.Shutdown()
                Next
                m_Models.Clear()
                For Each m As Lines In Me.m_Lines
                    m.Shutdown()
                Next
                m_Lines.Clear()
                For Each m As Lines In Me.m_FrameLines
                    m.Shutdown()
                Next
                m_FrameLines.Clear()
                For Each m As Lines In Me.m_BoundingBoxLines
                    m.Shutdown()
                Next
                m_BoundingBoxLines.Clear()
                For Each m As Lines In Me.m_TempLines
                    m.Shutdown()
                Next
                m_TempLines.Clear()
                For Each m As Lines In Me.m_LegendLines
                    m.Shutdown()
                Next
                m_LegendLines.Clear()
                For Each m As Lines In Me.m_GridLines
                    m.Shutdown()
                Next
                m_GridLines.Clear()

                For Each m As Points In Me.m_Points
                    m.Shutdown()
                Next
                m_Points.Clear()

                For Each m As UnShaddedAreas In Me.m_UnShaddedAreas
                    m.Shutdown()
                Next
                m_UnShaddedAreas.Clear()
                For Each m As UnShaddedAreas In Me.m_UnShaddedFrameAreas
                    m.Shutdown()
                Next
                m_UnShaddedFrameAreas.Clear()
                For Each m As UnShaddedAreas In Me.m_UnShaddedLegendAreas
                    m.Shutdown()
                Next
                m_UnShaddedLegendAreas.Clear()

                If Me.m_ColorShader IsNot Nothing Then Me.m_ColorShader.Shuddown()
                Me.m_ColorShader = New ColorShader()

                ' Create the light shader object.
                If Me.LightShader Is Nothing Then
                    Me.m_LightShader = New LightShader()
                Else
                    Me.LightShader.Shuddown()
                    m_LightShader = New LightShader
                End If

                ' Initialize the light shader object.
                If Me.LightShader.Initialize(D3D.Device, windowHandle) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the light shader object.")
                    Return False
                End If
                ' Create the spot light shader object.
                If Me.SpotLightShader Is Nothing Then
                    Me.m_SpotLightShader = New SpotLightShader()
                Else
                    Me.SpotLightShader.Shuddown()
                    m_SpotLightShader = New SpotLightShader
                End If

                ' Initialize the spot light shader object.
                If Me.SpotLightShader.Initialize(D3D.Device, windowHandle) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the spot light shader object.")
                    Return False
                End If
                ' Create the light object.
                If Me.Light Is Nothing Then
                    Me.m_Light = New Light()
                End If

                '' Initialize the light object.
                Me.Light.SetAmbientColor(0.15F, 0.15F, 0.15F, 1.0F)
                Me.Light.SetDiffuseColor(1.0F, 1.0F, 1.0F, 1.0F)
                Me.Light.SetDirection(0.0F, 0.0F, 1.0F)
                Me.Light.SetSpecularColor(1.0F, 1.0F, 1.0F, 1.0F)
                Me.Light.SetSpecularPower(32.0F)

                ' Create the spotlight object.
                If Me.SpotLight Is Nothing Then
                    Me.m_SpotLight = New Light()
                End If

                ' Initialize the spot light object.
                m_SpotLight.SetAmbientColor(0.15F, 0.15F, 0.15F, 1.0F)
                m_SpotLight.SetDiffuseColor(0.5F, 0.5F, 0.5F, 0.5F)
                m_SpotLight.SetDirection(0.0F, 0.0F, 1.0F)
                m_SpotLight.SetSpecularColor(0.5F, 0.5F, 0.5F, 0.5F)
                m_SpotLight.SetSpecularPower(32.0F)
                m_SpotLight.SetCutoff(10)
                m_SpotLight.setExponent(10)

                ' Create the texture shader object.
                If Me.TextureShader Is Nothing Then
                    Me.m_TextureShader = New TextureShader()
                Else
                    Me.TextureShader.Shuddown()
                    m_TextureShader = New TextureShader
                End If
                If Me.TextureShader.Initialize(D3D.Device, windowHandle) = False Then
                    MsgBox("Could not initialize the texture shader object.")

                End If
                ' Create the render texture shader object.
                If Me.RenderTexture Is Nothing Then
                    Me.m_RenderTexture = New RenderTexture()
                Else
                    Me.RenderTexture.Shutdown()
                    m_RenderTexture = New RenderTexture
                End If
                If Me.RenderTexture.Initialize(D3D.Device, configuration.Width, configuration.Height) = False Then
                    MsgBox("Could not initialize the Render texture shader object.")
                End If


                ' Create the floor model object.
                If Me.FloorModel Is Nothing Then
                    Me.m_FloorModel = New Model()
                Else
                    Me.FloorModel.Shutdown()
                    m_FloorModel = New Model
                End If

                ' Initialize the floor model object.
                If Me.FloorModel.Initialize(Me.D3D.Device, _
                    "floor.txt", "blue01.dds") = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the floor model object.")
                    Return False
                End If

                ' Create the reflection shader object.
                If Me.ReflectionShader Is Nothing Then
                    Me.m_ReflectionShader = New ReflectionShader()
                Else
                    Me.ReflectionShader.Shuddown()
                    m_ReflectionShader = New ReflectionShader
                End If

                ' Initialize the reflection shader object.
                If Me.ReflectionShader.Initialize(Me.D3D.Device, windowHandle) = False Then
                    Global.System.Windows.Forms.MessageBox.Show("Could not initialize the reflection shader object.")
                    Return False
                End If

                Me.DoNotShowTexture = False

                ClearDXTextData()
                ClearDXTempTextData()

                GC.Collect()

                Return True
            Catch ex As Exception
                Global.System.Windows.Forms.MessageBox.Show("Could not initialize Direct3D" & vbLf _
                    & "Error is '" & ex.Message & "'!" & vbCrLf & ex.StackTrace & vbCrLf & ex.Source)
                Return False
            End Try

        End Function


#End Region

#Region " Shutdown "

        ''' <summary>
        ''' Releases the shaders and their lights, every buffer list, the floor, the camera, the
        ''' DX11 object and the font batch, and sets the lists to Nothing. After this, any method
        ''' that touches a list fails, and Initialize does not recreate the lists, so the instance
        ''' cannot be used again.
        ''' </summary>
        Public Sub [Shutdown]()

            If Me.LightShader IsNot Nothing Then
                Me.LightShader.Shuddown()
                Me.m_LightShader = Nothing
                ' The directional light goes with the light shader and the spot light with its
                ' shader; if a shader is already Nothing, its light is left in place.
                Me.m_Light = Nothing
            End If
            If Me.SpotLightShader IsNot Nothing Then
                Me.SpotLightShader.Shuddown()
                Me.m_SpotLightShader = Nothing
                Me.m_SpotLight = Nothing
            End If

            If Me.ColorShader IsNot Nothing Then
                Me.ColorShader.Shuddown()
                Me.m_ColorShader = Nothing
            End If

            If Me.ReflectionShader IsNot Nothing Then
                Me.ReflectionShader.Shuddown()
                Me.m_ReflectionShader = Nothing
            End If

            If Me.TextureShader IsNot Nothing Then
                Me.TextureShader.Shuddown()
                Me.m_TextureShader = Nothing
            End If
            If Me.RenderTexture IsNot Nothing Then
                Me.RenderTexture.Shutdown()
                Me.m_RenderTexture = Nothing
            End If

            If Me.DepthShader IsNot Nothing Then
                Me.DepthShader.Shuddown()
                Me.m_DepthShader = Nothing
            End If

            If Me.ShadowShader IsNot Nothing Then
                Me.ShadowShader.Shuddown()
                Me.m_ShadowShader = Nothing
            End If
            ' Setting the loop variable to Nothing only clears the local reference; the list
            ' itself is emptied by Clear afterwards.
            Dim m As Model
            For Each m In Me.m_Models
                If m IsNot Nothing Then
                    m.Shutdown()
                    m = Nothing
                End If
            Next
            m_Models.Clear()
            m_Models = Nothing


            If Me.FloorModel IsNot Nothing Then
                ' Release the floor model object.
                Me.FloorModel.Shutdown()
                Me.m_FloorModel = Nothing
            End If


            Dim l As Lines = Nothing
            ' release all other Lines
            For Each l In Me.m_Lines
                If l IsNot Nothing Then
                    l.Shutdown()
                    l = Nothing
                End If
            Next
            m_Lines.Clear()
            m_Lines = Nothing


            Dim l2 As Lines = Nothing
            For Each l2 In Me.m_FrameLines
                If l2 IsNot Nothing Then
                    l2.Shutdown()
                    l2 = Nothing
                End If
            Next
            m_FrameLines.Clear()
            m_FrameLines = Nothing

            Dim ll As Lines = Nothing
            For Each ll In Me.m_GridLines
                If ll IsNot Nothing Then
                    ll.Shutdown()
                    ll = Nothing
                End If
            Next
            m_GridLines.Clear()
            m_GridLines = Nothing

            Dim l8 As Lines = Nothing
            For Each l8 In Me.m_TempLines
                If l8 IsNot Nothing Then
                    l8.Shutdown()
                    l8 = Nothing
                End If
            Next
            m_TempLines.Clear()
            m_TempLines = Nothing

            Dim l3 As Lines = Nothing
            For Each l3 In Me.m_BoundingBoxLines
                If l3 IsNot Nothing Then
                    l3.Shutdown()
                    l3 = Nothing
                End If
            Next
            m_BoundingBoxLines.Clear()
            m_BoundingBoxLines = Nothing

            Dim l4 As Lines = Nothing
            For Each l4 In Me.m_LegendLines
                If l4 IsNot Nothing Then
                    l4.Shutdown()
                    l4 = Nothing
                End If
            Next
            m_LegendLines.Clear()
            m_LegendLines = Nothing

            Dim l5 As Lines = Nothing
            For Each l5 In Me.m_TempHandleLines
                If l5 IsNot Nothing Then
                    l5.Shutdown()
                    l5 = Nothing
                End If
            Next
            m_TempHandleLines.Clear()
            m_TempHandleLines = Nothing


            Dim l6 As Lines = Nothing
            For Each l6 In Me.m_SelectionLines
                If l6 IsNot Nothing Then
                    l6.Shutdown()
                    l6 = Nothing
                End If
            Next
            m_SelectionLines.Clear()
            m_SelectionLines = Nothing

            Dim p As Points = Nothing
            For Each p In Me.m_Points
                If p IsNot Nothing Then
                    p.Shutdown()
                    p = Nothing
                End If
            Next
            m_Points.Clear()
            m_Points = Nothing

            Dim u As UnShaddedAreas = Nothing
            For Each u In Me.m_UnShaddedAreas
                If u IsNot Nothing Then
                    u.Shutdown()
                    u = Nothing
                End If
            Next
            m_UnShaddedAreas.Clear()
            m_UnShaddedAreas = Nothing

            Dim u2 As UnShaddedAreas = Nothing
            For Each u2 In Me.m_UnShaddedFrameAreas
                If u2 IsNot Nothing Then
                    u2.Shutdown()
                    u2 = Nothing
                End If
            Next
            m_UnShaddedFrameAreas.Clear()
            m_UnShaddedFrameAreas = Nothing

            Dim u3 As UnShaddedAreas = Nothing
            For Each u3 In Me.m_UnShaddedLegendAreas
                If u3 IsNot Nothing Then
                    u3.Shutdown()
                    u3 = Nothing
                End If
            Next
            m_UnShaddedLegendAreas.Clear()
            m_UnShaddedLegendAreas = Nothing


            If Me.Camera IsNot Nothing Then
                ' Release the camera object.
                Me.Camera = Nothing
            End If

            ' D3D is shut down after all the buffers and shaders that were created on its device.
            If D3D IsNot Nothing Then
                ' Release the Direct3D object.
                D3D.Shutdown()
                D3D = Nothing
            End If

            If FontBatch IsNot Nothing Then
                FontBatch.Dispose()
                FontBatch = Nothing
            End If
            GC.Collect()
        End Sub

#End Region

#Region "Clear lines and points"
        ''' <summary>
        ''' Shuts down and empties every buffer list but keeps the lists themselves, the shaders,
        ''' lights, floor and camera, so the instance can be refilled with the Initialize* and
        ''' Create* methods. The text tables are not touched.
        ''' </summary>
        Public Sub Clear()


            Dim m As Model = Nothing
            For Each m In Me.m_Models
                If m IsNot Nothing Then
                    m.Shutdown()
                    m = Nothing
                End If
            Next
            m_Models.Clear()

            Dim l As Lines = Nothing
            For Each l In Me.m_Lines
                If l IsNot Nothing Then
                    l.Shutdown()
                    l = Nothing
                End If
            Next
            m_Lines.Clear()


            Dim l2 As Lines = Nothing
            For Each l2 In Me.m_FrameLines
                If l2 IsNot Nothing Then
                    l2.Shutdown()
                    l2 = Nothing
                End If
            Next
            m_FrameLines.Clear()


            Dim ll As Lines = Nothing
            For Each ll In Me.m_GridLines
                If ll IsNot Nothing Then
                    ll.Shutdown()
                    ll = Nothing
                End If
            Next
            m_GridLines.Clear()

            Dim l8 As Lines = Nothing
            For Each l8 In Me.m_TempLines
                If l8 IsNot Nothing Then
                    l8.Shutdown()
                    l8 = Nothing
                End If
            Next
            m_TempLines.Clear()

            Dim l3 As Lines = Nothing
            For Each l3 In Me.m_BoundingBoxLines
                If l3 IsNot Nothing Then
                    l3.Shutdown()
                    l3 = Nothing
                End If
            Next
            m_BoundingBoxLines.Clear()

            Dim l4 As Lines = Nothing
            For Each l4 In Me.m_LegendLines
                If l4 IsNot Nothing Then
                    l4.Shutdown()
                    l4 = Nothing
                End If
            Next
            m_LegendLines.Clear()


            Dim l5 As Lines = Nothing
            For Each l5 In Me.m_TempHandleLines
                If l5 IsNot Nothing Then
                    l5.Shutdown()
                    l5 = Nothing
                End If
            Next
            m_TempHandleLines.Clear()

            Dim l6 As Lines = Nothing
            For Each l6 In Me.m_SelectionLines
                If l6 IsNot Nothing Then
                    l6.Shutdown()
                    l6 = Nothing
                End If
            Next
            m_SelectionLines.Clear()

            Dim p As Points = Nothing
            For Each p In Me.m_Points
                If p IsNot Nothing Then
                    p.Shutdown()
                    p = Nothing
                End If
            Next
            m_Points.Clear()

            Dim u As UnShaddedAreas = Nothing
            For Each u In Me.m_UnShaddedAreas
                If u IsNot Nothing Then
                    u.Shutdown()
                    u = Nothing
                End If
            Next
            m_UnShaddedAreas.Clear()

            Dim u2 As UnShaddedAreas = Nothing
            For Each u2 In Me.m_UnShaddedFrameAreas
                If u2 IsNot Nothing Then
                    u2.Shutdown()
                    u2 = Nothing
                End If
            Next
            m_UnShaddedFrameAreas.Clear()

            Dim u3 As UnShaddedAreas = Nothing
            For Each u3 In Me.m_UnShaddedLegendAreas
                If u3 IsNot Nothing Then
                    u3.Shutdown()
                    u3 = Nothing
                End If
            Next
            m_UnShaddedLegendAreas.Clear()

            GC.Collect()
        End Sub

#End Region

#Region " Frame "

        ''' <summary>
        ''' One frame: advance the shared rotation, render the reflection texture unless
        ''' DoNotShowTexture is set, then draw and present the scene. A False from the reflection
        ''' pass returns before the scene is drawn.
        ''' </summary>
        Public Function [Frame]() As Boolean

            ' Update the rotation variable each frame.
            Rotate()

            If Me.DoNotShowTexture = False Then
                ' Render the reflection to a texture.
                If Me.RenderToTexture(Rotation) = False Then
                    Return False
                End If
            End If

            ' Render the graphics scene.
            Return Render(Rotation)
        End Function

        ''' <summary>
        ''' Clears to the background colour and presents the frame with nothing drawn.
        ''' </summary>
        Public Function [FrameBlank]() As Boolean
            D3D.BeginScene(CSng(BackGroundColor.R / 255), CSng(BackGroundColor.G / 255), CSng(BackGroundColor.B / 255), 1.0F)

            D3D.EndScene()
            Return True
        End Function

#End Region

#Region " Render "

        ''' <summary>
        ''' Sends output to RenderTexture, clears it to opaque black and builds the camera's
        ''' reflection view for height -0.5, the same offset the floor is translated by in Render.
        ''' It then draws every model with the texture shader and that view.
        ''' SetBackBufferRenderTarget at the end is needed, or the main scene would also be drawn
        ''' into the texture.
        ''' </summary>
        Private Function RenderToTexture(ByVal rotation As Single) As Boolean

            Dim worldMatrix As Matrix
            Dim reflectionViewMatrix As Matrix
            Dim projectionMatrix As Matrix


            ' Set the render target to be the render texture and clear it.
            Me.RenderTexture.SetRenderTarget(D3D.DeviceContext, D3D.DepthStencilView)
            Me.RenderTexture.ClearRendertarget(D3D.DeviceContext, m_D3D.DepthStencilView, 0.0F, 0.0F, 0.0F, 1.0F)


            ' Use the camera to render the reflection and create a reflection view matrix.
            Me.Camera.RenderReflection(CType(-0.5, Single))

            ' Get the camera reflection view matrix instead of the normal view matrix.
            reflectionViewMatrix = Me.Camera.GetReflectionViewMatrix()

            ' Get the world and projection matrices.
            worldMatrix = Me.D3D.WorldMatrix
            projectionMatrix = Me.D3D.ProjectionMatrix

            ' Render the models
            For Each model As Model In m_Models
                ' Put the model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                model.Render(D3D.DeviceContext)

                ' Render the model using the texture shader and the reflection view matrix.
                Me.TextureShader.Render(Me.D3D.DeviceContext, model.IndexCount, worldMatrix, _
                                       reflectionViewMatrix, projectionMatrix, model.Texture.TextureResource)

            Next

            ' Reset the render target back to the original back buffer and not the render to texture anymore.
            D3D.SetBackBufferRenderTarget()

            Return True
        End Function

        ''' <summary>
        ''' Draws the three text tables and the snap text with the sprite batch; it returns False
        ''' without drawing when all three counts are zero and SnapText is empty. The cached
        ''' rasterizer, blend, depth and sampler states are set before Begin and again after End, so
        ''' the 3D passes of the next frame find the states captured in CreateFontBatch instead of
        ''' those left by the sprite batch.
        ''' </summary>
        Private Function RenderFont() As Boolean
            If DXNumberTexts = 0 AndAlso DXNumberTempTexts = 0 AndAlso DXNumberLegendTexts = 0 AndAlso SnapText = "" Then
                Return False
            End If
            If FontBatch Is Nothing Then
                CreateFontBatch()
            End If

            D3D.DeviceContext.Rasterizer.State = _rasterState
            D3D.DeviceContext.OutputMerger.SetBlendState(_blendState)
            D3D.DeviceContext.OutputMerger.SetDepthStencilState(_depthState)
            D3D.DeviceContext.PixelShader.SetSampler(0, _samplerState)


            FontBatch.Resize()

            FontBatch.Begin()

            DrawFontBatchText()
            FontBatch.[End]()

            D3D.DeviceContext.Rasterizer.State = _rasterState
            D3D.DeviceContext.OutputMerger.SetBlendState(_blendState)
            D3D.DeviceContext.OutputMerger.SetDepthStencilState(_depthState)
            D3D.DeviceContext.PixelShader.SetSampler(0, _samplerState)

            Return True
        End Function

        ''' <summary>
        ''' Captured by CreateFontBatch from D3D when the batch is made; later changes to D3D's
        ''' states are not picked up.
        ''' </summary>
        Private _rasterState As SharpDX.Direct3D11.RasterizerState
        Private _blendState As SharpDX.Direct3D11.BlendState
        Private _depthState As SharpDX.Direct3D11.DepthStencilState
        Private _samplerState As SharpDX.Direct3D11.SamplerState

        ''' <summary>
        ''' Captures the device's rasterizer state, alpha-disabled blend state, depth state and
        ''' first pixel-shader sampler for RenderFont to restore, then loads Arial16.tkb from the
        ''' configured shaders path. D3D must be initialized before this runs.
        ''' </summary>
        Private Function CreateFontBatch() As Boolean


            _rasterState = D3D.RasterState
            _blendState = D3D.alphaDisableBlendingState
            _depthState = D3D.DepthStencilState
            ' GetSamplers(0, 1) returns an array of one element: the sampler bound to pixel shader
            ' slot 0 at this moment.
            _samplerState = D3D.DeviceContext.PixelShader.GetSamplers(0, 1)(0)


            Dim FontFileName As String = ZenvoTia.DX11.System.SystemConfiguration.ShadersFilePath & "Arial16.tkb"
            FontBatch = New SharpBatch(D3D.Device, D3D.DeviceContext, FontFileName)

        End Function

        ''' <summary>
        ''' Creates the font batch on first use, so text can be measured before any frame has been
        ''' drawn; the size returned is at scale 1.
        ''' </summary>
        Public Function MeasureString(ByVal InString As String) As Vector2
            If FontBatch Is Nothing Then
                CreateFontBatch()
            End If


            Return FontBatch.MeasureString(InString)

        End Function

        ''' <summary>
        ''' Works out where to place a text along a real-world segment and at what angle. Both ends
        ''' and the midpoint are projected to pixels. HAlign picks the start (-1), midpoint (0) or
        ''' end (1), and VAlign shifts up by half the height (0), the full height (1) or nothing
        ''' (-1). The shift is scaled by TFact×inAsize and turned with the text, so alignment holds
        ''' along slanted lines. Results come back through outX, outY and outAngle, and FontBatch
        ''' must exist.
        ''' </summary>
        Private Function DrawTextCalculateInsertPoint(ByVal inA1 As String, ByVal InHAlign As Int32, _
                                                      ByVal inVAlign As Int32, _
                                                      ByVal inX1 As Double, ByVal inY1 As Double, ByVal inz1 As Double, ByVal InX2 As Double, ByVal iny2 As Double, ByVal inz2 As Double, ByVal inAsize As Single, _
                                                      ByRef outX As Double, ByRef outY As Double, ByRef outAngle As Double) As Boolean

            Dim X1_Screen As Double
            Dim Y1_Screen As Double
            Dim z1_Screen As Double

            Dim X2_Screen As Double
            Dim Y2_Screen As Double
            Dim Z2_Screen As Double
            Dim XMid_Screen As Double
            Dim YMid_Screen As Double
            Dim ZMid_Screen As Double

            Dim aX As Single
            Dim aY As Single
            Dim xIncr As Single
            Dim yIncr As Single

            ' 0.7 is the same factor DrawFontBatchText applies to the text scale, so the offsets
            ' match the size the text is drawn at.
            Dim TFact As Double = 0.7

            ' FontBatch must already exist here; RenderFont creates it before DrawFontBatchText
            ' calls this method.
            Dim sdxMeasurement As Vector2 = FontBatch.MeasureString(inA1)

            Dim outAngleX As Double = 0
            TransformRealToScreen(inX1, inY1, inz1, X1_Screen, Y1_Screen, z1_Screen)
            TransformRealToScreen(InX2, iny2, inz2, X2_Screen, Y2_Screen, Z2_Screen)

            ' The midpoint is projected from the 3D midpoint, which under perspective can differ
            ' from the midpoint of the two projected ends.
            TransformRealToScreen((inX1 + InX2) / 2, (inY1 + iny2) / 2, (inz1 + inz2) / 2, XMid_Screen, YMid_Screen, ZMid_Screen)

            ' A segment that projects to a single pixel leaves outAngle as the caller set it,
            ' which is 0, and leaves outAngleX at 0.
            If Y2_Screen - Y1_Screen <> 0 OrElse X2_Screen - X1_Screen <> 0 Then

                outAngle = Atan2(Y2_Screen - Y1_Screen, X2_Screen - X1_Screen)

                ' This value from the raw deltas is replaced by -outAngle at the end of the block.
                outAngleX = Atan2(-(Y2_Screen - Y1_Screen), X2_Screen - X1_Screen)

                ' Segments within 3 pixels of horizontal or vertical snap to exact angles. Any
                ' other segment pointing left is turned by PI so the text still reads left to
                ' right: screen (100, 100) to (40, 160) gives Atan2(60, -60) = 3PI/4, plus PI =
                ' 7PI/4.
                If Math.Abs(Y2_Screen - Y1_Screen) < 3 Then
                    If X2_Screen < X1_Screen Then
                        outAngle = PI
                    Else
                        outAngle = 0
                    End If
                ElseIf CType(Math.Abs(X1_Screen - X2_Screen), Integer) < 3 Then
                    If Y2_Screen >= Y1_Screen Then
                        outAngle = PI / 2
                    Else
                        outAngle = -PI / 2
                    End If

                Else
                    If X2_Screen < X1_Screen AndAlso Y2_Screen - Y1_Screen > 0 Then
                        outAngle = outAngle + PI
                    ElseIf X2_Screen < X1_Screen AndAlso (Y2_Screen - Y1_Screen) < 0 Then
                        outAngle = outAngle - PI
                    End If

                End If
                ' The rotation below uses this negated angle; together with its sine terms it
                ' turns the offset by +outAngle on screen.
                outAngleX = -outAngle
            End If

            ' Worked case: a horizontal segment from screen (100, 200) to (300, 200), HAlign 0,
            ' VAlign 0, measured size (80, 20) and inAsize 1. The insert point is the midpoint
            ' (200, 200), aX = -0.7×80/2 = -28, aY = -0.7×20/2 = -7 and the angle is 0, so the
            ' result is (172, 193).
            Select Case InHAlign
                Case 0
                    Select Case inVAlign
                        Case 0
                            outX = CType(XMid_Screen, Integer)
                            outY = CType(YMid_Screen, Integer)
                            aX = -CType(TFact * inAsize * sdxMeasurement.X / 2, Single)
                            aY = -CType(TFact * inAsize * sdxMeasurement.Y / 2, Single)

                        Case 1
                            outX = CType(XMid_Screen, Integer)
                            outY = CType(YMid_Screen, Integer)
                            aX = -CType(TFact * inAsize * sdxMeasurement.X / 2, Single)
                            aY = -CType(TFact * inAsize * sdxMeasurement.Y, Single)

                        Case -1
                            outX = CType(XMid_Screen, Integer)
                            outY = CType(YMid_Screen, Integer)
                            ' Alignment codes other than -1, 0 and 1 match no case, which leaves
                            ' outX and outY at the caller's 0 and puts the text at the top-left
                            ' corner.
                            aX = -CType(TFact * inAsize * sdxMeasurement.X / 2, Single)
                            aY = 0
                    End Select
                ' HAlign -1 anchors at the first end with no horizontal shift; HAlign 1 anchors at
                ' the second end and shifts back by the full scaled width, so the text ends there.
                Case -1
                    Select Case inVAlign
                        Case 0
                            outX = CType(X1_Screen, Integer)
                            outY = CType(Y1_Screen, Integer)
                            aX = 0
                            aY = -CType(TFact * inAsize * sdxMeasurement.Y / 2, Single)

                        Case 1
                            outX = CType(X1_Screen, Integer)
                            outY = CType(Y1_Screen, Integer)
                            aX = 0
                            aY = -CType(TFact * inAsize * sdxMeasurement.Y, Single)

                        Case -1
                            outX = CType(X1_Screen, Integer)
                            outY = CType(Y1_Screen, Integer)
                            aX = 0
                            aY = 0
                    End Select
                Case 1
                    Select Case inVAlign
                        Case 0
                            outX = CType(X2_Screen, Integer)
                            outY = CType(Y2_Screen, Integer)
                            aX = -CType(TFact * inAsize * sdxMeasurement.X, Single)
                            aY = -CType(TFact * inAsize * sdxMeasurement.Y / 2, Single)

                        Case 1
                            outX = CType(X2_Screen, Integer)
                            outY = CType(Y2_Screen, Integer)
                            aX = -CType(TFact * inAsize * sdxMeasurement.X, Single)
                            aY = -CType(TFact * inAsize * sdxMeasurement.Y, Single)

                        Case -1
                            outX = CType(X2_Screen, Integer)
                            outY = CType(Y2_Screen, Integer)
                            aX = -CType(TFact * inAsize * sdxMeasurement.X, Single)
                            aY = 0

                    End Select
            End Select

            ' A standard 2D rotation of (aX, aY) by outAngleX; with angle 0 the increments equal
            ' aX and aY.
            xIncr = CType(aX * Cos(outAngleX) + aY * Sin(outAngleX), Single)
            yIncr = CType(-aX * Sin(outAngleX) + aY * Cos(outAngleX), Single)

            outX = outX + xIncr
            outY = outY + yIncr

        End Function

        ''' <summary>
        ''' Draws the snap text first, then the DX text, temp text and legend text tables in that
        ''' order, each with 1-based indices. Colours come from ConvertIntegerToColor, with alpha
        ''' forced to 255.
        ''' </summary>
        Private Function DrawFontBatchText() As Boolean
            Dim i As Integer
            Dim clr As Integer
            Dim sdxClr As SharpDX.Color

            Dim DrawColor As Global.System.Drawing.Color

            ' draw snap text
            If SnapText <> "" Then
                Dim sdxMeasurement As SharpDX.Vector2
                Dim Tfactor As Integer = 255
                clr = SnapTextClr
                Tfactor = 255

                ' Tfactor is ByRef, so a colour integer above 256³ can change it, but the SharpDX
                ' colour built below always uses alpha 255.
                DrawColor = ConvertIntegerToColor(clr, Tfactor)
                sdxClr = New SharpDX.Color(DrawColor.R, DrawColor.G, DrawColor.B, 255)

                ' The snap position is used directly as screen pixels, with no projection.
                Dim xR As Double = SnapTextX
                Dim yR As Double = SnapTextY
                Dim zR As Double = SnapTextZ

                Dim inA1 As String = SnapText

                sdxMeasurement = FontBatch.MeasureString(inA1)
                Dim outY As Double = yR
                ' Moves the text up by half its height measured at scale 1, then draws it at scale
                ' 0.5.
                outY = outY - sdxMeasurement.Y * 0.5
                FontBatch.DrawString(inA1, CType(xR, Integer), CType(outY, Integer), sdxClr, 0.0F, 0.5F)
            End If

            ' DXTextData rows: 1 colour, 2 size, 3–5 first point, 6–8 second point, 9 angle, 10
            ' and 11 the horizontal and vertical alignment. The points are real-world coordinates
            ' that DrawTextCalculateInsertPoint projects.
            For i = 1 To DXNumberTexts
                clr = CType(DXTextData(1, i), Integer)
                Dim Tfactor As Integer = 255

                DrawColor = ConvertIntegerToColor(clr, Tfactor)
                sdxClr = New SharpDX.Color(DrawColor.R, DrawColor.G, DrawColor.B, 255)

                Dim inA1 As String = DXTextString(i)
                Dim asize As Single = DXTextData(2, i)
                Dim Angle As Double = DXTextData(9, i)
                Dim x1 As Double = DXTextData(3, i)
                Dim z1 As Double = DXTextData(5, i)
                Dim y1 As Double = DXTextData(4, i)
                Dim x2 As Double = DXTextData(6, i)
                Dim z2 As Double = DXTextData(8, i)
                Dim y2 As Double = DXTextData(7, i)
                Dim AngleTfact As Single = DXTextData(9, i)
                Dim HAlign As Int32 = CType(DXTextData(10, i), Int32)
                Dim VAlign As Int32 = CType(DXTextData(11, i), Int32)
                Dim outX As Double
                Dim outY As Double
                Dim outAngle As Double
                outAngle = 0
                outX = 0
                outY = 0
                DrawTextCalculateInsertPoint(inA1, HAlign, VAlign, x1, y1, z1, x2, y2, z2, asize, outX, outY, outAngle)

                ' The drawn scale 0.7×asize matches the TFact used for the alignment offsets;
                ' outAngle is in radians.
                FontBatch.DrawString(inA1, CType(outX, Integer), CType(outY, Integer), sdxClr, CType(outAngle, Single), CType(0.7 * asize, Single))
            Next

            ' Temp text rows already hold screen coordinates, because DXAddOneTempText projects
            ' them, and row 9 holds an angle in radians. Drawing uses a fixed scale of 0.7 for
            ' every temp text.
            For i = 1 To DXNumberTempTexts
                clr = CType(DXTempTextData(1, i), Integer)
                Dim Tfactor As Integer = 255

                DrawColor = ConvertIntegerToColor(clr, Tfactor)
                sdxClr = New SharpDX.Color(DrawColor.R, DrawColor.G, DrawColor.B, 255)

                Dim inA1 As String = DXTempTextString(i)
                Dim asize As Single = DXTempTextData(2, i)
                Dim Angle As Double = DXTempTextData(9, i)
                Dim x1 As Double = DXTempTextData(3, i)
                Dim z1 As Double = DXTempTextData(5, i)
                Dim y1 As Double = DXTempTextData(4, i)
                Dim x2 As Double = DXTempTextData(6, i)
                Dim z2 As Double = DXTempTextData(8, i)
                Dim y2 As Double = DXTempTextData(7, i)
                Dim AngleTfact As Single = DXTempTextData(9, i)

                Dim sdxMeasurement As SharpDX.Vector2
                Dim aX As Single
                Dim aY As Single
                sdxMeasurement = FontBatch.MeasureString(inA1)

                ' Moves the start back by half the scaled width along the angle, so the text is
                ' centred on the midpoint of its two points: width 100 and angle 0 give aX = -35
                ' and aY = 0.
                aX = CType(-0.7 * sdxMeasurement.X / 2 * Cos(AngleTfact), Single)
                aY = CType(-0.7 * sdxMeasurement.Y / 2 * Sin(AngleTfact), Single)


                FontBatch.DrawString(inA1, CType((x1 + x2) / 2 + aX, Integer), CType((y1 + y2) / 2 + aY, Integer), sdxClr, AngleTfact, 0.7F)
            Next

            ' Legend texts use the same centring; their coordinates are the screen values given to
            ' DXAddOneLegendText, used without projection.
            For i = 1 To DXNumberLegendTexts
                clr = CType(DXLegendTextData(1, i), Integer)
                Dim Tfactor As Integer = 255
                DrawColor = ConvertIntegerToColor(clr, Tfactor)
                sdxClr = New SharpDX.Color(DrawColor.R, DrawColor.G, DrawColor.B, 255)
                Dim inA1 As String = DXLegendTextString(i)
                Dim asize As Single = DXLegendTextData(2, i)
                Dim Angle As Double = DXLegendTextData(9, i)
                Dim x1 As Double = DXLegendTextData(3, i)
                Dim z1 As Double = DXLegendTextData(5, i)
                Dim y1 As Double = DXLegendTextData(4, i)
                Dim x2 As Double = DXLegendTextData(6, i)
                Dim z2 As Double = DXLegendTextData(8, i)
                Dim y2 As Double = DXLegendTextData(7, i)
                Dim AngleTfact As Single = DXLegendTextData(9, i)

                Dim sdxMeasurement As SharpDX.Vector2

                Dim aX As Single
                Dim aY As Single
                sdxMeasurement = FontBatch.MeasureString(inA1)
                aX = CType(-0.7 * sdxMeasurement.X / 2 * Cos(AngleTfact), Single)
                aY = CType(-0.7 * sdxMeasurement.Y / 2 * Sin(AngleTfact), Single)

                FontBatch.DrawString(inA1, CType((x1 + x2) / 2 + aX, Integer), CType((y1 + y2) / 2 + aY, Integer), sdxClr, AngleTfact, 0.7F)

            Next
            Return True
        End Function
#End Region

#Region "Initialize storys lines"

        ''' <summary>
        ''' Number of story passes RenderStorys makes; the Story* arrays are read at indices 1 to
        ''' NumberStorys.
        ''' </summary>
        Public NumberStorys As Int32
        ''' <summary>
        ''' Each Story* array holds, for each story, the index in the matching list where that
        ''' story's entries begin.
        ''' </summary>
        Public StoryFrameLine() As Int32
        Public StoryLine() As Int32
        Public StoryUnShaddedFrameArea() As Int32
        Public StoryUnShaddedArea() As Int32
        Public StoryModel() As Int32
        ''' <summary>
        ''' When True, Render hands the whole frame to RenderStorys.
        ''' </summary>
        Public RenderForStorys As Boolean
        ''' <summary>
        ''' ReDim sizes each array from 0 to InNumbers, so index 0 is spare and earlier contents are
        ''' lost.
        ''' </summary>
        Public Sub InitializeStoryArrays(ByVal InNumbers As Int32)
            NumberStorys = InNumbers
            ReDim StoryFrameLine(InNumbers)
            ReDim StoryLine(InNumbers)
            ReDim StoryUnShaddedFrameArea(InNumbers)
            ReDim StoryUnShaddedArea(InNumbers)
        End Sub

        ''' <summary>
        ''' Records the four start indices for story StNo, which must lie between 1 and
        ''' NumberStorys.
        ''' </summary>
        Public Function AddOneStoryIndices(ByVal StNo As Int32, ByVal FrameLine As Int32, ByVal Line As Int32, _
                                           ByVal FrameArea As Int32, ByVal Area As Int32) As Boolean
            StoryFrameLine(StNo) = FrameLine
            StoryLine(StNo) = Line
            StoryUnShaddedFrameArea(StNo) = FrameArea
            StoryUnShaddedArea(StNo) = Area
        End Function
#End Region

#Region " RenderStorys "

        ''' <summary>
        ''' Draws the scene in NumberStorys passes, each drawing only its own story's slice of
        ''' m_Lines, m_UnShaddedFrameAreas, m_FrameLines and m_UnShaddedAreas. Overlay lists,
        ''' points, models and the floor go in the first pass only, and grid lines and legend areas
        ''' in the last. The scene is begun once before the loop and presented once after it, so all
        ''' passes land in the same frame.
        ''' </summary>
        Private Function RenderStorys(ByVal rotation As Single) As Boolean
            ' Clear the buffers to begin the scene.
            D3D.BeginScene(CSng(BackGroundColor.R / 255), CSng(BackGroundColor.G / 255), CSng(BackGroundColor.B / 255), 1.0F)
            ' With NumberStorys 0 the loop body never runs, and only the selection, handle lines
            ' and text are drawn.
            For I1 As Int32 = 1 To Me.NumberStorys
                ' Generate the view matrix based on the camera's position.

                Me.Camera.Render()

                ' Get the world, view, and projection matrices from the camera and Direct3D objects.

                Dim lightDir As Vector3 = Me.Camera.LightDirection


                Dim viewMatrix As Matrix = Me.Camera.ViewMatrix
                Dim worldMatrix As Matrix = Me.D3D.WorldMatrix
                Dim projectionMatrix As Matrix = Me.D3D.ProjectionMatrix
                Dim orthoMatrix As Matrix = Me.D3D.OrthoMatrix

                Me.D3D.TurnOnAlphaBlending()


                If I1 = 1 Then
                    For Each l4 As Lines In Me.m_TempLines
                        ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                        l4.Render(D3D.DeviceContext)
                        ' Render the Lines model using the color shader.
                        If Me.ColorShader.Render(D3D.DeviceContext, l4.IndexCount, worldMatrix, _
                                                viewMatrix, projectionMatrix) = False Then
                            Return False
                        End If
                    Next

                    For Each l3 As Lines In Me.m_BoundingBoxLines
                        ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                        l3.Render(D3D.DeviceContext)
                        ' Render the Lines model using the color shader.
                        If Me.ColorShader.Render(D3D.DeviceContext, l3.IndexCount, worldMatrix, _
                                                viewMatrix, projectionMatrix) = False Then
                            Return False
                        End If
                    Next

                    'Render Legend Lines
                    If DoingPanOrRotate() = False Then
                        For Each l5 As Lines In Me.m_LegendLines
                            ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                            l5.Render(D3D.DeviceContext)
                            ' Render the Lines model using the color shader.
                            If Me.ColorShader.Render(D3D.DeviceContext, l5.IndexCount, worldMatrix, _
                                                   viewMatrix, projectionMatrix) = False Then
                                Return False
                            End If
                        Next
                    End If

                    For Each m As Points In Me.m_Points


                        ' Put the points vertex and index buffers on the graphics pipeline to prepare them for drawing.
                        If m.IndexCount > 6 Then

                            m.Render(D3D.DeviceContext)


                            ' Render the model using the light shader.
                            Me.LightShader.Render(D3D.DeviceContext, m.IndexCount, worldMatrix, viewMatrix, projectionMatrix, _
                                                m.Texture.TextureResource, Me.Light.Direction, Me.Light.AmbientColor, Me.Light.DiffuseColor, _
                                                Me.Camera.GetPosition(), Me.Light.SpecularColor, Me.Light.SpecularPower)

                        End If
                    Next
                End If

                ' A story's slice runs from its start index to one before the next story's start;
                ' the first story starts at 0. Example: three stories with StoryLine(2) = 5,
                ' StoryLine(3) = 9 and 12 lines: story 1 draws 0–4, story 2 draws 5–8 and story 3
                ' draws 9–11.
                Dim StartIndex As Int32
                Dim EndIndex As Int32
                If I1 = 1 Then
                    StartIndex = 0
                Else
                    StartIndex = Me.StoryLine(I1)
                End If
                ' The last story ends at the last index of m_Lines. The clamp below keeps any
                ' other end within m_Lines.
                If I1 = Me.NumberStorys Then
                    EndIndex = Me.m_Lines.Count - 1
                Else
                    EndIndex = Me.StoryLine(I1 + 1) - 1
                End If

                If EndIndex >= Me.m_Lines.Count Then
                    EndIndex = Me.m_Lines.Count - 1
                End If

                ' Render the model2
                For I As Int32 = StartIndex To EndIndex

                    Dim model As Lines = Me.m_Lines(I)
                    ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                    model.Render(D3D.DeviceContext)
                    ' Render the model using the color shader.
                    If Me.ColorShader.Render(D3D.DeviceContext, model.IndexCount, worldMatrix, viewMatrix, projectionMatrix) = False Then
                        Return False
                    End If
                Next

                ' Render the model2
                D3D.TurnOnDepthBias(0)

                ' Same slicing for the frame areas, which are drawn with depth bias 0.
                If I1 = 1 Then
                    StartIndex = 0
                Else
                    StartIndex = Me.StoryUnShaddedFrameArea(I1)
                End If
                If I1 = Me.NumberStorys Then
                    EndIndex = Me.m_UnShaddedFrameAreas.Count - 1
                Else
                    EndIndex = Me.StoryUnShaddedFrameArea(I1 + 1) - 1
                End If
                If EndIndex >= Me.m_UnShaddedFrameAreas.Count Then
                    EndIndex = Me.m_UnShaddedFrameAreas.Count - 1
                End If

                For I As Int32 = StartIndex To EndIndex

                    Dim model As UnShaddedAreas = Me.m_UnShaddedFrameAreas(I)
                    ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                    model.Render(D3D.DeviceContext)
                    ' Render the model using the color shader.
                    If Me.ColorShader.Render(D3D.DeviceContext, model.IndexCount, worldMatrix, viewMatrix, projectionMatrix) = False Then
                        Return False
                    End If

                Next


                If I1 = 1 Then
                    StartIndex = 0
                Else
                    StartIndex = Me.StoryFrameLine(I1)
                End If
                If I1 = Me.NumberStorys Then
                    EndIndex = Me.m_FrameLines.Count - 1
                Else
                    EndIndex = Me.StoryFrameLine(I1 + 1) - 1
                End If


                If EndIndex >= Me.m_FrameLines.Count Then
                    EndIndex = Me.m_FrameLines.Count - 1
                End If

                For I As Int32 = StartIndex To EndIndex

                    ' Empty frame-line entries skip the shader call.
                    Dim model As Lines = Me.m_FrameLines(I)
                    ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                    model.Render(D3D.DeviceContext)
                    ' Render the model using the color shader.
                    If model Is Nothing OrElse model.IndexCount <= 0 Then
                        Continue For
                    End If

                    If Me.ColorShader.Render(D3D.DeviceContext, model.IndexCount, worldMatrix, viewMatrix, projectionMatrix) = False Then
                        Return False
                    End If

                Next

                ' Render the model2
                If I1 = NumberStorys Then
                    ' Grid lines are drawn once, in the last pass.
                    For Each l1 As Lines In Me.m_GridLines


                        ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                        l1.Render(D3D.DeviceContext)
                        ' Render the Lines model using the color shader.
                        If Me.ColorShader.Render(D3D.DeviceContext, l1.IndexCount, worldMatrix, _
                                                viewMatrix, projectionMatrix) = False Then
                            Return False
                        End If
                    Next
                End If
                'Render unshadded areas
                D3D.TurnOnDepthBias(200)
                ' In story mode the unshaded areas get depth bias 200, not the 2000 used by
                ' Render.
                If I1 = 1 Then
                    StartIndex = 0
                Else
                    StartIndex = Me.StoryUnShaddedArea(I1)
                End If
                If I1 = Me.NumberStorys Then
                    EndIndex = Me.m_UnShaddedAreas.Count - 1
                Else
                    EndIndex = Me.StoryUnShaddedArea(I1 + 1) - 1
                End If
                If EndIndex >= Me.m_UnShaddedAreas.Count Then
                    EndIndex = Me.m_UnShaddedAreas.Count - 1
                End If

                For I As Int32 = StartIndex To EndIndex

                    Dim model As UnShaddedAreas = Me.m_UnShaddedAreas(I)
                    ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                    model.Render(D3D.DeviceContext)
                    ' Render the model using the color shader.
                    If Me.ColorShader.Render(D3D.DeviceContext, model.IndexCount, worldMatrix, viewMatrix, projectionMatrix) = False Then
                        Return False
                    End If

                Next
                If I1 = NumberStorys Then
                    If DoingPanOrRotate() = False Then
                        For Each l2 As UnShaddedAreas In Me.m_UnShaddedLegendAreas

                            ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                            l2.Render(D3D.DeviceContext)
                            ' Render the Lines model using the color shader.
                            If Me.ColorShader.Render(D3D.DeviceContext, l2.IndexCount, worldMatrix, _
                                                   viewMatrix, projectionMatrix) = False Then
                                Return False
                            End If
                        Next
                    End If
                End If
                ' Models are drawn with the spot light shader in the first pass only, and only
                ' when they have indices.
                If I1 = 1 Then
                    For Each m As Model In Me.m_Models


                        ' Put the model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                        m.Render(D3D.DeviceContext)
                        If m.IndexCount > 0 Then
                            ' Render the model using the spot light shader.
                            If Me.SpotLightShader.Render(D3D.DeviceContext, m.IndexCount, worldMatrix, viewMatrix, projectionMatrix, _
                                                        m.Texture.TextureResource, lightDir, SpotLight.AmbientColor, SpotLight.DiffuseColor, _
                                                        Camera.GetPosition(), SpotLight.SpecularColor, _
                                                        SpotLight.SpecularPower) = False Then
                                Return False
                            End If
                        End If
                    Next
                End If

                D3D.TurnOnDepthBias(0)

                D3D.TurnOffAlphaBlending()



                ' Reset the world matrix.
                worldMatrix = Me.D3D.WorldMatrix
                ' Matrix.Translation writes its ByRef result, so worldMatrix is replaced by a
                ' plain translation of -0.5 along Z rather than combined with the device world
                ' matrix.
                Matrix.Translation(0.0F, 0.0F, -0.5F, worldMatrix)

                Dim ReflectionViewMatrix As Matrix = Me.Camera.ReflectionViewMatrix

                ' The floor is drawn once, in the first pass, after alpha blending has been turned
                ' off.
                If I1 = 1 AndAlso DoNotShowFloor = False Then
                    ' Put the floor model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                    FloorModel.Render(D3D.DeviceContext)

                    ' Render the floor model using the light shader.
                    If Me.LightShader.Render(D3D.DeviceContext, FloorModel.IndexCount, worldMatrix, viewMatrix, projectionMatrix, _
                                                  FloorModel.Texture.TextureResource, Me.Light.Direction, Me.Light.AmbientColor, Me.Light.DiffuseColor, Me.Camera.GetPosition(), Me.Light.SpecularColor, Me.Light.SpecularPower) = False Then
                        Return False
                    End If

                End If
            Next
            ' Render Selection

            If Me.DoingPanOrRotate() = False Then

                ' Selection lines, handle lines and text are skipped while the mouse is held down
                ' in a pan or rotate mode.
                RenderSelection()
                RenderTempHandleLines()

                RenderFont()

            End If

            ' Present the rendered scene to the screen.
            D3D.EndScene()
            Return True
        End Function

#End Region

#Region " Render "

        ''' <summary>
        ''' Draws the whole scene in one pass: frame, temp, bounding box and legend lines; points
        ''' with the light shader; lines and grid; frame areas at bias 0; areas at bias 2000 and
        ''' legend areas; models with the spot light shader; then the floor with blending off, then
        ''' overlays and text. A shader failure returns False before EndScene, so that frame is not
        ''' presented.
        ''' </summary>
        Private Function Render(ByVal rotation As Single) As Boolean
            If Me.RenderForStorys Then
                Return RenderStorys(rotation)
            End If

            ' Clear the buffers to begin the scene.
            D3D.BeginScene(CSng(BackGroundColor.R / 255), CSng(BackGroundColor.G / 255), CSng(BackGroundColor.B / 255), 1.0F)


            ' Generate the view matrix based on the camera's position.

            Me.Camera.Render()

            ' Get the world, view, and projection matrices from the camera and Direct3D objects.

            Dim lightDir As Vector3 = Me.Camera.LightDirection


            Dim viewMatrix As Matrix = Me.Camera.ViewMatrix
            Dim worldMatrix As Matrix = Me.D3D.WorldMatrix
            Dim projectionMatrix As Matrix = Me.D3D.ProjectionMatrix
            Dim orthoMatrix As Matrix = Me.D3D.OrthoMatrix

            ' Alpha blending stays on for every line, area and model pass until just before the
            ' floor.
            Me.D3D.TurnOnAlphaBlending()

            For Each l4 As Lines In Me.m_FrameLines
                ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                l4.Render(D3D.DeviceContext)
                ' Render the Lines model using the color shader.
                If Me.ColorShader.Render(D3D.DeviceContext, l4.IndexCount, worldMatrix, _
                                        viewMatrix, projectionMatrix) = False Then
                    Return False
                End If
            Next

            For Each l4 As Lines In Me.m_TempLines
                ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                l4.Render(D3D.DeviceContext)
                ' Render the Lines model using the color shader.
                If Me.ColorShader.Render(D3D.DeviceContext, l4.IndexCount, worldMatrix, _
                                        viewMatrix, projectionMatrix) = False Then
                    Return False
                End If
            Next

            For Each l3 As Lines In Me.m_BoundingBoxLines
                ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                l3.Render(D3D.DeviceContext)
                ' Render the Lines model using the color shader.
                If Me.ColorShader.Render(D3D.DeviceContext, l3.IndexCount, worldMatrix, _
                                        viewMatrix, projectionMatrix) = False Then
                    Return False
                End If
            Next

            'Render Legend Lines
            If DoingPanOrRotate() = False Then
                For Each l5 As Lines In Me.m_LegendLines
                    ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                    l5.Render(D3D.DeviceContext)
                    ' Render the Lines model using the color shader.
                    If Me.ColorShader.Render(D3D.DeviceContext, l5.IndexCount, worldMatrix, _
                                           viewMatrix, projectionMatrix) = False Then
                        Return False
                    End If
                Next
            End If

            ' Points buffers with 6 or fewer indices are skipped entirely.
            For Each m As Points In Me.m_Points


                ' Put the points vertex and index buffers on the graphics pipeline to prepare them for drawing.
                If m.IndexCount > 6 Then
                    m.Render(D3D.DeviceContext)


                    ' Render the model using the light shader.
                    Me.LightShader.Render(D3D.DeviceContext, m.IndexCount, worldMatrix, viewMatrix, projectionMatrix, _
                                        m.Texture.TextureResource, Me.Light.Direction, Me.Light.AmbientColor, Me.Light.DiffuseColor, _
                                        Me.Camera.GetPosition(), Me.Light.SpecularColor, Me.Light.SpecularPower)

                End If
            Next


            For Each l6 As Lines In Me.m_Lines


                ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                l6.Render(D3D.DeviceContext)
                ' Render the Lines model using the color shader.
                If Me.ColorShader.Render(D3D.DeviceContext, l6.IndexCount, worldMatrix, _
                                        viewMatrix, projectionMatrix) = False Then
                    Return False
                End If
            Next


            For Each l7 As Lines In Me.m_GridLines


                ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                l7.Render(D3D.DeviceContext)
                ' Render the Lines model using the color shader.
                If Me.ColorShader.Render(D3D.DeviceContext, l7.IndexCount, worldMatrix, _
                                        viewMatrix, projectionMatrix) = False Then
                    Return False
                End If
            Next


            ' Frame areas are drawn at depth bias 0 and the areas after them at 2000, which
            ' offsets their depths from the frame areas.
            D3D.TurnOnDepthBias(0)
            For Each l4 As UnShaddedAreas In Me.m_UnShaddedFrameAreas

                ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                l4.Render(D3D.DeviceContext)
                ' Render the Lines model using the color shader.
                If Me.ColorShader.Render(D3D.DeviceContext, l4.IndexCount, worldMatrix, _
                                        viewMatrix, projectionMatrix) = False Then
                    Return False
                End If
            Next

            D3D.TurnOnDepthBias(2000)
            For Each l4 As UnShaddedAreas In Me.m_UnShaddedAreas

                ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                l4.Render(D3D.DeviceContext)
                ' Render the Lines model using the color shader.
                If Me.ColorShader.Render(D3D.DeviceContext, l4.IndexCount, worldMatrix, _
                                        viewMatrix, projectionMatrix) = False Then
                    Return False
                End If
            Next

            If DoingPanOrRotate() = False Then
                For Each l2 As UnShaddedAreas In Me.m_UnShaddedLegendAreas

                    ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                    l2.Render(D3D.DeviceContext)
                    ' Render the Lines model using the color shader.
                    If Me.ColorShader.Render(D3D.DeviceContext, l2.IndexCount, worldMatrix, _
                                           viewMatrix, projectionMatrix) = False Then
                        Return False
                    End If
                Next
            End If


            ' The camera's light direction is given to the spot light shader in place of the spot
            ' light's own direction.
            For Each m As Model In Me.m_Models

                ' Put the model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                m.Render(D3D.DeviceContext)
                If m.IndexCount > 0 Then
                    ' Render the model using the spot light shader.
                    If Me.SpotLightShader.Render(D3D.DeviceContext, m.IndexCount, worldMatrix, viewMatrix, projectionMatrix, _
                                               m.Texture.TextureResource, lightDir, SpotLight.AmbientColor, SpotLight.DiffuseColor, Camera.GetPosition(), SpotLight.SpecularColor, _
                                                SpotLight.SpecularPower) = False Then
                        Return False
                    End If
                End If
            Next

            D3D.TurnOnDepthBias(0)
            D3D.TurnOffAlphaBlending()



            ' Reset the world matrix.
            worldMatrix = Me.D3D.WorldMatrix
            ' Same translation-only world matrix as in RenderStorys, for the floor.
            Matrix.Translation(0.0F, 0.0F, -0.5F, worldMatrix)

            Dim ReflectionViewMatrix As Matrix = Me.Camera.ReflectionViewMatrix

            ' Put the floor model vertex and index buffers on the graphics pipeline to prepare them for drawing.
            If DoNotShowFloor = False Then
                FloorModel.Render(D3D.DeviceContext)

                ' Render the floor model using the light shader.
                If Me.LightShader.Render(D3D.DeviceContext, FloorModel.IndexCount, worldMatrix, viewMatrix, projectionMatrix, _
                                              FloorModel.Texture.TextureResource, Me.Light.Direction, Me.Light.AmbientColor, Me.Light.DiffuseColor, Me.Camera.GetPosition(), Me.Light.SpecularColor, Me.Light.SpecularPower) = False Then
                    Return False
                End If

            End If

            ' Render Selection

            If DoingPanOrRotate() = False Then
                RenderSelection()
                RenderTempHandleLines()

                RenderFont()

            End If
            ' Present the rendered scene to the screen.
            D3D.EndScene()
            Return True

        End Function

        ''' <summary>
        ''' True only while a mouse button is down in one of the five navigation modes; the mode
        ''' names are compared exactly as written.
        ''' </summary>
        Private Function DoingPanOrRotate() As Boolean
            If DXSystem.m_MouseDown Then
                If DXSystem.CurrentMouseMode = "Pan" OrElse DXSystem.CurrentMouseMode = "DynamicRotation" OrElse DXSystem.CurrentMouseMode = "Walk" OrElse DXSystem.CurrentMouseMode = "Rotate" OrElse DXSystem.CurrentMouseMode = "Elevator" Then
                    Return True
                End If
            End If
            Return False
        End Function
#End Region

#Region "RenderSelection"
        ''' <summary>
        ''' Draws the selection lines with an identity world matrix after refreshing the camera's
        ''' view matrix. Both render paths call it between the floor and EndScene, so it draws into
        ''' the frame that is already begun.
        ''' </summary>
        Public Function RenderSelection() As Boolean
            ' Generate the view matrix based on the camera's position.

            Me.Camera.Render()

            ' Get the world, view, and projection matrices from the camera and Direct3D objects.


            Dim viewMatrix As Matrix = Me.Camera.ViewMatrix
            Dim worldMatrix As Matrix = SharpDX.Matrix.Identity
            Dim projectionMatrix As Matrix = Me.D3D.ProjectionMatrix

            For Each l6 As Lines In Me.m_SelectionLines

                ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                l6.Render(D3D.DeviceContext)
                ' Render the Lines model using the color shader.
                If Me.ColorShader.Render(D3D.DeviceContext, l6.IndexCount, worldMatrix, _
                                        viewMatrix, projectionMatrix) = False Then
                    Return False
                End If
            Next

        End Function
#End Region

#Region "Render Temp Handle Lines"
        ''' <summary>
        ''' Same as RenderSelection for the handle lines that CreateSelectionTempHandleLines builds.
        ''' </summary>
        Public Function RenderTempHandleLines() As Boolean
            ' Generate the view matrix based on the camera's position.

            Me.Camera.Render()

            ' Get the world, view, and projection matrices from the camera and Direct3D objects.


            Dim viewMatrix As Matrix = Me.Camera.ViewMatrix
            Dim worldMatrix As Matrix = SharpDX.Matrix.Identity
            Dim projectionMatrix As Matrix = Me.D3D.ProjectionMatrix
            ' Render Temp Handle Lines
            For Each l6 As Lines In Me.m_TempHandleLines
                ' Put the Lines model vertex and index buffers on the graphics pipeline to prepare them for drawing.
                l6.Render(D3D.DeviceContext)
                ' Render the Lines model using the color shader.
                If Me.ColorShader.Render(D3D.DeviceContext, l6.IndexCount, worldMatrix, _
                                        viewMatrix, projectionMatrix) = False Then
                    Return False
                End If
            Next

        End Function
#End Region

#Region "DirectX Support"
        ' Project from 3d to screen
        Public Function GetProjectedCoordinates(ByVal Inx As Double, ByVal InY As Double, ByVal InZ As Double, ByRef OutX As Double, ByRef OutY As Double, ByRef OutZ As Double) As Boolean
            ' Projects a world point to pixels of viewport 0: world×view×projection, then
            ' Vector3.Project gives screen x and y and a depth z in the viewport's depth range. A
            ' NaN result returns the input unchanged. Any exception, including one from a context
            ' with no viewport, returns False and leaves the ByRef outputs as the caller set them.
            Try

                Dim sdxVector As New SharpDX.Vector3(CSng(Inx), CSng(InY), CSng(InZ))

                Dim sdxViewMatrix As SharpDX.Matrix
                sdxViewMatrix = Me.Camera.ViewMatrix

                Dim sdxProjectionMatrix As SharpDX.Matrix
                sdxProjectionMatrix = Me.D3D.ProjectionMatrix

                Dim sdxWorldMatrix As SharpDX.Matrix = Me.D3D.WorldMatrix

                Dim vports() As SharpDX.ViewportF
                vports = Me.D3D.DeviceContext.Rasterizer.GetViewports

                ' SharpDX matrices use row vectors, so this product order applies the world matrix
                ' first and the projection last.
                Dim FinalMatrix As SharpDX.Matrix = sdxWorldMatrix * sdxViewMatrix * sdxProjectionMatrix

                Dim ProjectResult As SharpDX.Vector3
                ProjectResult = SharpDX.Vector3.Project(sdxVector, vports(0).X, vports(0).Y, vports(0).Width, vports(0).Height, vports(0).MinDepth, vports(0).MaxDepth, FinalMatrix)
                Dim outvector As SharpDX.Vector3
                outvector = SharpDX.Vector3.Unproject(ProjectResult, vports(0).X, vports(0).Y, vports(0).Width, vports(0).Height, vports(0).MinDepth, vports(0).MaxDepth, FinalMatrix)

                If Single.IsNaN(ProjectResult.X) OrElse Single.IsNaN(ProjectResult.Y) OrElse Single.IsNaN(ProjectResult.Z) Then
                    OutX = Inx
                    OutY = InY
                    OutZ = InZ
                Else
                    OutX = ProjectResult.X
                    OutY = ProjectResult.Y
                    OutZ = ProjectResult.Z
                End If

                Return True

            Catch ex As Exception

            End Try
            Return False

        End Function

        ' Convert from Screen (2d) coordinates to Real (3d) coordinates

        Public Function TransformScreenToReal(ByVal Inx As Double, ByVal InY As Double, ByVal InZ As Double, ByRef OutX As Double, ByRef OutY As Double, ByRef OutZ As Double) As Boolean
            ' The reverse of the projection: Unproject takes pixel x and y and a depth z in the
            ' viewport depth range and returns the world point. The overlay builders pass z =
            ' ScreenNear/ScreenDepth×2; for example near 1 and depth 1000 give 0.002, a small
            ' depth near the front of the range. Exceptions return False with the outputs
            ' unchanged.
            Try

                Dim sdxViewMatrix As SharpDX.Matrix
                sdxViewMatrix = Me.Camera.ViewMatrix

                Dim sdxWorldMatrix As SharpDX.Matrix = Me.D3D.WorldMatrix

                Dim sdxProjectionMatrix As SharpDX.Matrix
                sdxProjectionMatrix = Me.D3D.ProjectionMatrix

                Dim vports() As SharpDX.ViewportF
                vports = Me.D3D.DeviceContext.Rasterizer.GetViewports

                Dim FinalMatrix As SharpDX.Matrix = sdxWorldMatrix * sdxViewMatrix * sdxProjectionMatrix

                Dim LookAt As New SharpDX.Vector3(Me.Camera.FocusX, Me.Camera.FocusY, Me.Camera.FocusZ)
                Dim ProjectResult As SharpDX.Vector3
                ProjectResult = SharpDX.Vector3.Project(LookAt, vports(0).X, vports(0).Y, vports(0).Width, vports(0).Height, vports(0).MinDepth, vports(0).MaxDepth, FinalMatrix)

                Dim sdxVector As New SharpDX.Vector3(CSng(Inx), CSng(InY), CSng(InZ))
                Dim outvector As SharpDX.Vector3
                outvector = SharpDX.Vector3.Unproject(sdxVector, vports(0).X, vports(0).Y, vports(0).Width, vports(0).Height, vports(0).MinDepth, vports(0).MaxDepth, FinalMatrix)
                OutX = outvector.X
                OutY = outvector.Y
                OutZ = outvector.Z

                Return True

            Catch ex As Exception

            End Try

            Return False

        End Function
        ''' <summary>
        ''' Each output component is the dot product of one matrix row with inV, that is M·v with v
        ''' as a column vector. SharpDX's own transforms multiply a row vector by the matrix, so
        ''' this equals a transform by the transpose.
        ''' </summary>
        Public Function MatrixXVector(ByVal inV As SharpDX.Vector4, ByVal InM As Matrix) As SharpDX.Vector4
            Dim x As Single
            Dim y As Single
            Dim z As Single
            Dim w As Single
            x = inV.X * InM.M11 + inV.Y * InM.M12 + inV.Z * InM.M13 + inV.W * InM.M14
            y = inV.X * InM.M21 + inV.Y * InM.M22 + inV.Z * InM.M23 + inV.W * InM.M24
            z = inV.X * InM.M31 + inV.Y * InM.M32 + inV.Z * InM.M33 + inV.W * InM.M34
            w = inV.X * InM.M41 + inV.Y * InM.M42 + inV.Z * InM.M43 + inV.W * InM.M44
            Return New Vector4(x, y, z, w)
        End Function

        ''' <summary>
        ''' Another name for GetProjectedCoordinates, used by the text, selection, handle and
        ''' bounding box code.
        ''' </summary>
        Public Function TransformRealToScreen(ByVal Inx As Double, ByVal InY As Double, ByVal InZ As Double, ByRef OutX As Double, ByRef OutY As Double, ByRef OutZ As Double) As Boolean


            Return GetProjectedCoordinates(Inx, InY, InZ, OutX, OutY, OutZ)
        End Function

#End Region


#Region "Rotate rate"

        ''' <summary>
        ''' Shared, so every Graphics instance advances the same rotation on each Frame.
        ''' </summary>
        Private Shared m_Rotation As Single


        Private Shared Property Rotation() As Single
            Get
                Return m_Rotation
            End Get
            Set(ByVal value As Single)
                m_Rotation = value

            End Set
        End Property

        ''' <summary>
        ''' Adds PI/200, about 0.0157, per call and subtracts 360 once the value passes 360, which
        ''' takes about 22,919 calls.
        ''' </summary>
        Private Shared Sub Rotate()

            Rotation += CType(PI / 200.0, Single)
            If Rotation > (360.0F) Then
                Rotation -= 360.0F
            End If
        End Sub

#End Region

#Region " ICloneable Interface "
        ' Shallow copy
        Public Function Clone() As Object Implements Global.System.ICloneable.Clone
            ' MemberwiseClone copies references, so the clone shares D3D, the camera, shaders,
            ' lists and text arrays with the original, and Shutdown on either one releases what
            ' both use.
            Return Me.MemberwiseClone()
        End Function
#End Region

#Region "Clear Temp texts and Lines"

        ''' <summary>
        ''' Shuts down and removes the temp lines. ReDim then gives the temp text table upper bound
        ''' 0, ready for DXAddOneTempText's growth check.
        ''' </summary>
        Public Function ClearTempLinesAndTexts() As Boolean
            For Each l As Lines In m_TempLines
                l.Shutdown()
            Next
            m_TempLines.Clear()
            DXNumberTempTexts = 0
            ReDim DXTempTextData(9, 0)
            ReDim DXTempTextString(0)

        End Function

        ''' <summary>
        ''' Clears the legend lines and legend areas together, because CreateLegendLines rebuilds
        ''' both from the same table.
        ''' </summary>
        Public Function ClearLegendLines() As Boolean
            For Each l As Lines In m_LegendLines
                l.Shutdown()
            Next
            m_LegendLines.Clear()
            For Each l As UnShaddedAreas In m_UnShaddedLegendAreas
                l.Shutdown()
            Next
            m_UnShaddedLegendAreas.Clear()
        End Function

#End Region
#Region " Angle Calculations "


        ' Angle calculation from increments
        Friend Function CalCulateAngle(ByVal xDiff As Double, ByVal yDiff As Double) As Double
            ' Returns the direction of (xDiff, yDiff) in radians. Off the axes the
            ' result lies in (0, 2PI): for example (-1, -1) gives PI + PI/4 = 5PI/4. On the axes
            ' it is 0, PI/2, PI or -PI/2, so straight down gives -PI/2, not 3PI/2. (0, 0) gives 0,
            ' because the second test overrides the first.
            Dim Ang As Double
            If xDiff = 0 Then
                If yDiff >= 0 Then
                    Ang = PI / 2.0
                Else : Ang = -PI / 2.0
                End If
            End If

            If yDiff = 0 Then
                If xDiff >= 0 Then
                    Ang = 0.0
                Else : Ang = PI
                End If
            End If

            ' Example: for (1, -1) Atan gives -PI/4, and the last case returns 2PI - PI/4 = 7PI/4.
            If xDiff <> 0 And yDiff <> 0 Then
                Ang = Math.Atan(yDiff / xDiff)
                If xDiff > 0 And yDiff > 0 Then
                    Ang = Math.Abs(Ang)
                End If
                If xDiff < 0 And yDiff > 0 Then
                    Ang = PI - Math.Abs(Ang)
                End If
                If xDiff < 0 And yDiff < 0 Then
                    Ang = PI + Math.Abs(Ang)
                End If
                If xDiff > 0 And yDiff < 0 Then
                    Ang = 2 * PI - Math.Abs(Ang)
                End If
            End If
            CalCulateAngle = Ang
        End Function

#End Region
        'group to hold temp texts in screen corrordinates

        Public MaxDxTexts As Int32 = 100
        ''' <summary>
        ''' Growth step for the text tables: each growth adds room for DELTAMEMORY×100 = 1000 more
        ''' entries, unless MaxDxTexts/10 is larger.
        ''' </summary>
        Public DELTAMEMORY As Int16 = 10
        ''' <summary>
        ''' DXNumberTexts, DXTextString and DXTextData form one 1-based table: entry i lives in
        ''' column i, column 0 is spare, and only entries 1 to the count are drawn.
        ''' </summary>
        Public DXNumberTexts As Int32
        Public DXTextString() As String
        Public DXTextData(,) As Single
        ''' <summary>
        ''' GDI text table, cleared together with the DX texts by ClearDXTextData and drawn by
        ''' DrawTextGDIPlus2.
        ''' </summary>
        Public DXNumberGDITexts As Int32
        Public DXGDITextString() As String
        Public DXGDITextData(,) As Single

        ''' <summary>
        ''' Temp texts, filled by DXAddOneTempText and drawn by DrawFontBatchText in screen
        ''' coordinates.
        ''' </summary>
        Public DXNumberTempTexts As Int32

        Public DXTempTextString() As String
        Public DXTempTextData(,) As Single

        ''' <summary>
        ''' A non-empty SnapText makes RenderFont draw it at SnapTextX, SnapTextY in pixels.
        ''' </summary>
        Public SnapText As String = ""
        Public SnapTextX As Double
        Public SnapTextY As Double
        Public SnapTextZ As Double
        Public SnapTextClr As Integer

        ''' <summary>
        ''' Legend texts, filled by DXAddOneLegendText; these arrays exist only after
        ''' ClearDXLegendTextData has run.
        ''' </summary>
        Public DXNumberLegendTexts As Int32
        Public DXLegendTextString() As String
        Public DXLegendTextData(,) As Single

#Region "temp texts"
        ''' <summary>
        ''' Adds a text placed between two real-world points. Both points are projected to the
        ''' screen and stored in the next 1-based slot with the colour, size 10 and an angle. The
        ''' angle comes from the unprojected coordinates and is adjusted so the text does not read
        ''' upside down.
        ''' </summary>
        Public Function DXAddOneTempText(ByVal inString As String, ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, _
                                   ByVal y2 As Double, ByVal z2 As Double, ByVal clr As Int32, Optional ByVal isScreen As Boolean = False) As Boolean
            Dim x3 As Double
            Dim x4 As Double
            Dim y3 As Double
            Dim y4 As Double
            Dim AngleScreen As Double
            Dim z3 As Double
            Dim z4 As Double
            DXNumberTempTexts += 1
            ' Comparison operators chain from left to right, so this reads (UBound < count) = True
            ' and grows the arrays when the new index is past the end.
            If UBound(DXTempTextString) < DXNumberTempTexts = True Then
                ' Example after ClearDXTempTextData: UBound is 0 and the count becomes 1; extraMem
                ' 1000 beats MaxDxTexts/10 = 10, so MaxDxTexts becomes 1000 and both arrays grow
                ' to upper bound 1001. ReDim Preserve can change only the last dimension, which is
                ' why the entry index is the second one.
                Dim extraMem = DELTAMEMORY * 100
                If extraMem < MaxDxTexts / 10 Then
                    extraMem = MaxDxTexts / 10
                End If
                ' MaxDxTexts is shared by the temp and legend tables, so growth in one changes the
                ' stored value the other reads.
                MaxDxTexts = extraMem
                ReDim Preserve DXTempTextString(DXNumberTempTexts + MaxDxTexts)
                ReDim Preserve DXTempTextData(9, DXNumberTempTexts + MaxDxTexts)
            End If
            DXTempTextString(DXNumberTempTexts) = inString
            TransformRealToScreen(x1, y1, z1, x3, y3, z3)
            TransformRealToScreen(x2, y2, z2, x4, y4, z4)
            ' Worked angles: (0, 0) to (-1, -1) gives Atan2(1, -1) = 3PI/4, which lies between
            ' PI/2 and PI and becomes 7PI/4. (0, 0) to (-1, 1) gives -3PI/4, and the third test
            ' adds PI to reach PI/4. (0, 0) to (-1, 0) gives PI, which the second test resets to
            ' 0.
            AngleScreen = Math.Atan2(y1 - y2, x2 - x1)
            If AngleScreen > PI / 2 And AngleScreen < PI Then
                AngleScreen = AngleScreen + PI
            End If
            If x2 < x1 And y2 - y1 = 0 Then
                AngleScreen = 0
            End If
            If x2 < x1 And y2 - y1 > 0 Then
                AngleScreen = AngleScreen + PI
            End If
            DXTempTextData(1, DXNumberTempTexts) = clr
            DXTempTextData(2, DXNumberTempTexts) = 10.0F
            ' Rows 3–8 store projected screen points, so the text stays at the same pixels after
            ' the camera moves, until it is added again.
            DXTempTextData(3, DXNumberTempTexts) = CType(x3, Single)
            DXTempTextData(4, DXNumberTempTexts) = CType(y3, Single)
            DXTempTextData(5, DXNumberTempTexts) = CType(z3, Single)
            DXTempTextData(6, DXNumberTempTexts) = CType(x4, Single)
            DXTempTextData(7, DXNumberTempTexts) = CType(y4, Single)
            DXTempTextData(8, DXNumberTempTexts) = CType(z4, Single)
            DXTempTextData(9, DXNumberTempTexts) = CType(AngleScreen, Single)


        End Function

        ''' <summary>
        ''' Single-point overload: both stored points are the same projected point, so the midpoint
        ''' used when drawing is that point. Angle is given in degrees and stored in radians; for
        ''' example 90 becomes about 1.5708.
        ''' </summary>
        Public Function DXAddOneTempText(ByVal inString As String, ByVal x1 As Double, ByVal y1 As Double, _
                                         ByVal z1 As Double, _
                                         ByVal Angle As Double, ByVal clr As Integer) As Boolean
            Dim x3 As Double
            Dim y3 As Double
            Dim z3 As Double
            DXNumberTempTexts += 1
            If UBound(DXTempTextString) < DXNumberTempTexts = True Then
                Dim extraMem = DELTAMEMORY * 100
                If extraMem < MaxDxTexts / 10 Then
                    extraMem = MaxDxTexts / 10
                End If
                MaxDxTexts = extraMem
                ReDim Preserve DXTempTextString(DXNumberTempTexts + MaxDxTexts)
                ReDim Preserve DXTempTextData(9, DXNumberTempTexts + MaxDxTexts)
            End If

            DXTempTextString(DXNumberTempTexts) = inString
            ' Seeding x3, y3, z3 with the input means that if the projection throws and returns
            ' False, the raw coordinates are stored instead of zeros.
            x3 = x1
            y3 = y1
            z3 = z1

            TransformRealToScreen(x1, y1, z1, x3, y3, z3)

            DXTempTextData(1, DXNumberTempTexts) = clr
            DXTempTextData(2, DXNumberTempTexts) = 10.0F
            DXTempTextData(3, DXNumberTempTexts) = CType(x3, Single)
            DXTempTextData(4, DXNumberTempTexts) = CType(y3, Single)
            DXTempTextData(5, DXNumberTempTexts) = CType(z3, Single)
            DXTempTextData(6, DXNumberTempTexts) = CType(x3, Single)
            DXTempTextData(7, DXNumberTempTexts) = CType(y3, Single)
            DXTempTextData(8, DXNumberTempTexts) = CType(z3, Single)
            DXTempTextData(9, DXNumberTempTexts) = CType(Angle * PI / 180, Single)
        End Function

        ''' <summary>
        ''' Adds a legend text whose x and y are stored as given, with no projection, so they act as
        ''' screen pixels when drawn. z becomes ScreenNear/ScreenDepth×2 and the size 13.
        ''' ClearDXLegendTextData must already have created the arrays.
        ''' </summary>
        Public Function DXAddOneLegendText(ByVal inString As String, _
                                           ByVal x1 As Double, ByVal y1 As Double, _
                                           ByVal z1 As Double, _
                                           ByVal Angle As Double, ByVal clr As Integer) As Boolean
            Dim x3 As Double
            Dim y3 As Double
            Dim z3 As Double

            DXNumberLegendTexts += 1
            If UBound(DXLegendTextString) < DXNumberLegendTexts = True Then
                Dim extraMem = DELTAMEMORY * 100
                If extraMem < MaxDxTexts / 10 Then
                    extraMem = MaxDxTexts / 10
                End If
                MaxDxTexts = extraMem
                ReDim Preserve DXLegendTextString(DXNumberLegendTexts + MaxDxTexts)
                ReDim Preserve DXLegendTextData(9, DXNumberLegendTexts + MaxDxTexts)
            End If

            DXLegendTextString(DXNumberLegendTexts) = inString
            x3 = x1
            y3 = y1
            z3 = z1

            Dim FFact As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
            x3 = x1
            y3 = y1
            z3 = FFact


            DXLegendTextData(1, DXNumberLegendTexts) = clr
            DXLegendTextData(2, DXNumberLegendTexts) = 13.0F
            DXLegendTextData(3, DXNumberLegendTexts) = CType(x3, Single)
            DXLegendTextData(4, DXNumberLegendTexts) = CType(y3, Single)
            DXLegendTextData(5, DXNumberLegendTexts) = CType(z3, Single)
            DXLegendTextData(6, DXNumberLegendTexts) = CType(x3, Single)
            DXLegendTextData(7, DXNumberLegendTexts) = CType(y3, Single)
            DXLegendTextData(8, DXNumberLegendTexts) = CType(z3, Single)
            DXLegendTextData(9, DXNumberLegendTexts) = CType(Angle * PI / 180, Single)
        End Function

        ''' <summary>
        ''' Adds one two-vertex temp line. With isScreen the ends are unprojected from pixel x and y
        ''' at depth z, and in OrthoView 3 or 4 each z is held at no more than camera Z minus
        ''' 10×ScreenNear. Otherwise the coordinates are used as world points. Each call appends its
        ''' own Lines buffer through InitializeTempLines.
        ''' </summary>
        Public Function DXAddOneTempLine(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, _
                                      ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal clr As Integer, ByVal isScreen As Boolean) As Boolean

            Dim LinePt As Lines.ModelFormat()
            ' Upper bound 1 gives the two vertices of one segment.
            ReDim LinePt(1)

            Dim sdxColor As SharpDX.Color4 = ConveryIntegerColor2SharpColor(clr)
            ' add one temp line

            Dim xs1 As Double
            Dim ys1 As Double
            Dim zs1 As Double
            Dim xs2 As Double
            Dim ys2 As Double
            Dim zs2 As Double
            If isScreen Then
                Dim FFact As Double = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth
                TransformScreenToReal(x1, y1, z1, xs1, ys1, zs1)
                TransformScreenToReal(x2, y2, z2, xs2, ys2, zs2)
                If DXSystem.OrthoView = 4 OrElse DXSystem.OrthoView = 3 Then
                    If zs1 > Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear Then
                        zs1 = Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear
                    End If
                    If zs2 > Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear Then
                        zs2 = Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear
                    End If
                End If
            Else
                xs1 = x1
                ys1 = y1
                zs1 = z1
                xs2 = x2
                ys2 = y2
                zs2 = z2
            End If
            With LinePt(0)
                .x = CType(xs1, Single)
                .y = CType(ys1, Single)
                .z = CType(zs1, Single)
                .clr = sdxColor
            End With

            With LinePt(1)
                .x = CType(xs2, Single)
                .y = CType(ys2, Single)
                .z = CType(zs2, Single)
                .clr = sdxColor
            End With

            Me.InitializeTempLines(LinePt, Nothing)
        End Function

        ''' <summary>
        ''' Turns a colour integer into an opaque Color4. 0 maps to mid grey, 128/255 ≈ 0.502 per
        ''' channel; positive values are decoded by ConvertIntegerToColor; a negative value leaves
        ''' the default Color, whose channels are all 0, giving black. Alpha is 1 in every case.
        ''' </summary>
        Private Function ConveryIntegerColor2SharpColor(ByVal clr As Int32) As SharpDX.Color4
            Dim drColor As Global.System.Drawing.Color
            Dim Tfactor As Integer
            If clr = 0 Then
                drColor = Global.System.Drawing.Color.FromArgb(Tfactor, 128, 128, 128)
                drColor.ToArgb()
            ElseIf clr >= 0 Then
                drColor = ConvertIntegerToColor(clr, Tfactor)
                drColor.ToArgb()
            End If

            Return New SharpDX.Color4(CSng(drColor.R / 255), CSng(drColor.G / 255), CSng(drColor.B / 255), 1)


        End Function

        ''' <summary>
        ''' Decodes a colour integer as R + 256×G + 65536×B after taking the absolute value. Above
        ''' 256³, the whole multiple of 256³ becomes the alpha through the ByRef Tfactor. Examples:
        ''' 255 gives red, 16711680 gives blue, and 2×16777216 + 255 gives alpha 2 with red. If
        ''' FromArgb rejects a component, the catch returns the empty Color.
        ''' </summary>
        Friend Function ConvertIntegerToColor(ByVal InColor As Integer, Optional ByRef Tfactor As Integer = 255) As Global.System.Drawing.Color
            Dim Red As Integer
            Dim Green As Integer
            Dim Blue As Integer
            ConvertIntegerToColor = Nothing
            Try
                InColor = Math.Abs(InColor)
                If InColor > 256 * 256 * 256 Then
                    Dim newTFact As Int32 = CInt(Int(InColor / 256 / 256 / 256))
                    InColor = InColor - newTFact * 256 * 256 * 256
                    Tfactor = newTFact
                End If
                ' Int floors each division: for 65793 (1 + 256 + 65536), Blue is 1, the remainder
                ' 257, Green 1 and Red 1.
                Blue = CInt(Int(InColor / 256 / 256))
                Dim remainder As Double = InColor - Blue * 256 * 256
                Green = CInt(Int(remainder / 256))
                Red = CInt(remainder - Green * 256)
                ConvertIntegerToColor = Global.System.Drawing.Color.FromArgb(Tfactor, Red, Green, Blue)
            Catch exparam As Exception
                Return ConvertIntegerToColor
            End Try

            Return ConvertIntegerToColor
        End Function
#End Region

#Region "GDI plus text"
        ''' <summary>
        ''' GDI+ surface of the host picture box or form; CreateGraphics makes it on first use and
        ''' it is kept for all later GDI+ drawing.
        ''' </summary>
        Property Grap As Global.System.Drawing.Graphics

        ''' <summary>
        ''' Picks the picture box when DXSystem.UsingPictureBox is set and the main form otherwise.
        ''' Once Grap exists, later calls change nothing, so a later switch of host control is not
        ''' followed.
        ''' </summary>
        Public Function CreateGraphics() As Boolean
            If Grap Is Nothing Then
                If DXSystem.UsingPictureBox Then
                    Grap = DXSystem.MainPicture.CreateGraphics
                Else
                    Grap = DXSystem.MainForm.CreateGraphics
                End If
                SetGraphicsAttributesForFasterDrawing(Grap, False)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Set for speed: low interpolation, high-speed compositing and 1-bit text, with
        ''' anti-aliasing on unless DoNotUseAntiAlias is passed.
        ''' </summary>
        Private Function SetGraphicsAttributesForFasterDrawing(ByVal g As Global.System.Drawing.Graphics, Optional ByVal DoNotUseAntiAlias As Boolean = False) As Boolean
            g.InterpolationMode = Global.System.Drawing.Drawing2D.InterpolationMode.Low
            If DoNotUseAntiAlias Then
                g.SmoothingMode = Global.System.Drawing.Drawing2D.SmoothingMode.None
            Else
                g.SmoothingMode = Global.System.Drawing.Drawing2D.SmoothingMode.AntiAlias
            End If

            g.PixelOffsetMode = Global.System.Drawing.Drawing2D.PixelOffsetMode.None
            g.CompositingQuality = Global.System.Drawing.Drawing2D.CompositingQuality.HighSpeed
            g.TextRenderingHint = Global.System.Drawing.Text.TextRenderingHint.SingleBitPerPixel
            Return True
        End Function
        ''' <summary>
        ''' Draws segments 1 to UBound(x1) with one pen, so element 0 of each array is skipped and
        ''' y1, x2 and y2 need at least the same upper bound. The Sync flush waits until GDI+ has
        ''' finished drawing.
        ''' </summary>
        Public Function DrawLines(ByVal x1() As Single, ByVal y1() As Single, ByVal x2() As Single, ByVal y2() As Single, ByVal clr As Int32, ByVal width As Single) As Boolean

            CreateGraphics()
            Dim drColor As Global.System.Drawing.Color = ConvertIntegerToColor(clr)
            Dim drColorPen As Global.System.Drawing.Pen = New Global.System.Drawing.Pen(drColor, width)
            For i = 1 To UBound(x1)
                Grap.DrawLine(drColorPen, x1(i), y1(i), x2(i), y2(i))
            Next
            drColorPen.Dispose()
            Grap.Flush(Global.System.Drawing.Drawing2D.FlushIntention.Sync)

        End Function


        ''' <summary>
        ''' Draws one segment straight onto the host control, dashed when asked. There is no flush
        ''' here, so FlushGraphics may be needed afterwards.
        ''' </summary>
        Public Function DrawOneLine(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal clr As Integer, ByVal width As Single, ByVal isDashed As Boolean) As Boolean

            CreateGraphics()
            Dim drColor As Global.System.Drawing.Color = ConvertIntegerToColor(clr)

            Dim drColorPen As Global.System.Drawing.Pen = New Global.System.Drawing.Pen(drColor, width)
            If isDashed Then
                drColorPen.DashStyle = Global.System.Drawing.Drawing2D.DashStyle.Dash
            End If
            Grap.DrawLine(drColorPen, x1, y1, x2, y2)
            drColorPen.Dispose()

            Return True
        End Function

        ''' <summary>
        ''' Grap must already exist, from CreateGraphics or from one of the drawing calls.
        ''' </summary>
        Public Function FlushGraphics() As Boolean
            Grap.Flush(Global.System.Drawing.Drawing2D.FlushIntention.Sync)

            Return True
        End Function


        ''' <summary>
        ''' Each Clear*TextData method sets the count to 0 and recreates the arrays with upper bound
        ''' 0, dropping all entries.
        ''' </summary>
        Public Function ClearDXGDITextData() As Boolean
            DXNumberGDITexts = 0
            ReDim DXGDITextString(0)
            ReDim DXGDITextData(9, 0)

        End Function

        Public Function ClearDXTextData() As Boolean
            DXNumberTexts = 0
            ReDim DXTextString(0)
            ' Rows run to 11 here, not 9, because rows 10 and 11 hold the alignment codes read by
            ' DrawFontBatchText.
            ReDim DXTextData(11, 0)
            ClearDXGDITextData()
        End Function

        Public Function ClearDXTempTextData() As Boolean
            DXNumberTempTexts = 0
            ReDim DXTempTextString(0)
            ReDim DXTempTextData(9, 0)

        End Function

        Public Function ClearDXLegendTextData() As Boolean
            DXNumberLegendTexts = 0
            ReDim DXLegendTextString(0)
            ReDim DXLegendTextData(9, 0)

        End Function

        ''' <summary>
        ''' Draws each GDI text at its projected first point. The graphics origin is moved there and
        ''' rotated by row 9, which RotateTransform reads as degrees, and the text is centred
        ''' horizontally on that origin. Errors from DrawString are ignored, so one bad entry does
        ''' not stop the rest.
        ''' </summary>
        Public Function DrawTextGDIPlus2() As Boolean
            If DXNumberGDITexts = 0 Then
                Return True
            End If
            Dim drColor As Global.System.Drawing.Color
            CreateGraphics()

            For i = 1 To Me.DXNumberGDITexts

                Dim clr As Integer = CType(Me.DXGDITextData(1, i), Int32)
                drColor = ConvertIntegerToColor(clr)
                Dim inA1 As String = Me.DXGDITextString(i)
                Dim asize As Single = Me.DXGDITextData(2, i)
                Dim Angle As Single = Me.DXGDITextData(9, i)
                Dim x1 As Double = Me.DXGDITextData(3, i)
                Dim y1 As Double = Me.DXGDITextData(4, i)
                Dim z1 As Double = Me.DXGDITextData(5, i)
                Dim xp As Double
                Dim yp As Double
                Dim zp As Double

                TransformRealToScreen(x1, y1, z1, xp, yp, zp)

                ' A new Arial font of size row 2 is created and disposed for every entry.
                Dim drFont As Global.System.Drawing.Font = New Global.System.Drawing.Font("Arial", asize)
                Dim drpointf As Global.System.Drawing.PointF
                drpointf = New Global.System.Drawing.PointF(0, 0)
                Dim drbrush As Global.System.Drawing.SolidBrush = New Global.System.Drawing.SolidBrush(drColor)

                Dim drStringFormat As Global.System.Drawing.StringFormat = New Global.System.Drawing.StringFormat()
                drStringFormat.Alignment = Global.System.Drawing.StringAlignment.Center

                Dim OriginalTransform As Global.System.Drawing.Drawing2D.Matrix
                OriginalTransform = Grap.Transform

                ' Translate first, then rotate, so the rotation turns the text about its insert
                ' point.
                Grap.TranslateTransform(CType(xp, Single), CType(yp, Single))
                Grap.RotateTransform(Angle)
                Try

                    Grap.DrawString(inA1, drFont, drbrush, drpointf, drStringFormat)

                Catch ex As Exception

                End Try
                ' The transform is undone three ways: the steps are reversed, the saved matrix is
                ' restored, and ResetTransform then leaves the identity in every case.
                Grap.RotateTransform(-Angle)
                Grap.TranslateTransform(-CType(xp, Single), -CType(yp, Single))


                Grap.Transform = OriginalTransform
                Grap.ResetTransform()
                drFont.Dispose()
                drbrush.Dispose()
                drStringFormat.Dispose()
            Next
            FlushGraphics()

        End Function

        ''' <summary>
        ''' Same drawing as DrawTextGDIPlus2, for the DX text table, using only the first point of
        ''' each entry.
        ''' </summary>
        Public Function DrawTextGDIPlus() As Boolean
            If DXNumberTexts = 0 Then
                Return True
            End If
            Dim drColor As Global.System.Drawing.Color
            CreateGraphics()

            For i = 1 To Me.DXNumberTexts

                Dim clr As Integer = CType(Me.DXTextData(1, i), Int32)
                drColor = ConvertIntegerToColor(clr)
                Dim inA1 As String = Me.DXTextString(i)
                Dim asize As Single = Me.DXTextData(2, i)
                Dim Angle As Single = Me.DXTextData(9, i)
                Dim x1 As Double = Me.DXTextData(3, i)
                Dim y1 As Double = Me.DXTextData(4, i)
                Dim z1 As Double = Me.DXTextData(5, i)
                Dim xp As Double
                Dim yp As Double
                Dim zp As Double
                TransformRealToScreen(x1, y1, z1, xp, yp, zp)

                Dim drFont As Global.System.Drawing.Font = New Global.System.Drawing.Font("Arial", asize)
                Dim drpointf As Global.System.Drawing.PointF
                drpointf = New Global.System.Drawing.PointF(0, 0)
                Dim drbrush As Global.System.Drawing.SolidBrush = New Global.System.Drawing.SolidBrush(drColor)

                Dim drStringFormat As Global.System.Drawing.StringFormat = New Global.System.Drawing.StringFormat()
                drStringFormat.Alignment = Global.System.Drawing.StringAlignment.Center

                Dim OriginalTransform As Global.System.Drawing.Drawing2D.Matrix
                OriginalTransform = Grap.Transform

                Grap.TranslateTransform(CType(xp, Single), CType(yp, Single))
                Grap.RotateTransform(Angle)
                Try

                    Grap.DrawString(inA1, drFont, drbrush, drpointf, drStringFormat)

                Catch ex As Exception

                End Try
                Grap.RotateTransform(-Angle)
                Grap.TranslateTransform(-CType(xp, Single), -CType(yp, Single))


                Grap.Transform = OriginalTransform
                Grap.ResetTransform()
                drFont.Dispose()
                drbrush.Dispose()
                drStringFormat.Dispose()
            Next
            FlushGraphics()

        End Function

        Public Function DrawText() As Boolean

        End Function

#End Region

#Region "Bounding Box"

        ''' <summary>
        ''' Shuts down and removes every bounding box buffer; CreateBoundingBoxLines calls it so
        ''' that each build replaces the previous box.
        ''' </summary>
        Public Function ClearBoundingBoxLines() As Boolean
            For Each l As Lines In m_BoundingBoxLines
                l.Shutdown()
            Next
            m_BoundingBoxLines.Clear()

        End Function


        ''' <summary>
        ''' DXBoundingBoxLines is 1-based by column: rows 1–3 hold the first world point, 4–6 the
        ''' second, and 7 the colour integer.
        ''' </summary>
        Public DXNumberBoundingBoxLines As Int32
        Public DXBoundingBoxLines(,) As Single

        ''' <summary>
        ''' Rebuilds the bounding box as one Lines buffer. Each world segment is projected to pixels
        ''' and then unprojected at depth ScreenNear/ScreenDepth×2, which keeps it on the same
        ''' screen ray but moves it near the front of the depth range. When OrthoView is not 0, z is
        ''' also held at no more than camera Z minus 10×ScreenNear.
        ''' </summary>
        Public Function CreateBoundingBoxLines() As Boolean
            ClearBoundingBoxLines()
            If DXNumberBoundingBoxLines <= 0 Then
                ClearBoundingBoxLines()

            Else
                Dim LinePt As Lines.ModelFormat()
                ' Two vertices per segment: segment i uses entries 2i-2 and 2i-1, so 3 segments
                ' fill entries 0 to 5.
                ReDim LinePt(DXNumberBoundingBoxLines * 2 - 1)
                Dim sdxScreenContrlol As Global.System.Windows.Forms.Control
                If DXSystem.UsingPictureBox Then
                    sdxScreenContrlol = DXSystem.MainPicture
                Else
                    sdxScreenContrlol = DXSystem.MainForm
                End If
                Dim iWidth As Single = CType(sdxScreenContrlol.Width, Single)
                Dim iHeight As Single = CType(sdxScreenContrlol.Height, Single)
                For i = 1 To DXNumberBoundingBoxLines
                    Dim x1 As Double = Me.DXBoundingBoxLines(1, i)
                    Dim y1 As Double = Me.DXBoundingBoxLines(2, i)
                    Dim z1 As Double = Me.DXBoundingBoxLines(3, i)
                    Dim x2 As Double = Me.DXBoundingBoxLines(4, i)
                    Dim y2 As Double = Me.DXBoundingBoxLines(5, i)
                    Dim z2 As Double = Me.DXBoundingBoxLines(6, i)

                    ' The projection overwrites x1 to z2, so the values read from the table above
                    ' are replaced with screen values.
                    TransformRealToScreen(Me.DXBoundingBoxLines(1, i), Me.DXBoundingBoxLines(2, i), Me.DXBoundingBoxLines(3, i), x1, y1, z1)
                    TransformRealToScreen(Me.DXBoundingBoxLines(4, i), Me.DXBoundingBoxLines(5, i), Me.DXBoundingBoxLines(6, i), x2, y2, z2)
                    Dim xs1 As Double
                    Dim ys1 As Double
                    Dim zs1 As Double
                    Dim xs2 As Double
                    Dim ys2 As Double
                    Dim zs2 As Double
                    ' All three branches unproject the same way; only the branch for non-zero
                    ' OrthoView also holds z.
                    If DXSystem.OrthoView = 0 AndAlso DXSystem.Perspective Then
                        Dim sFFact As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, sFFact, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, sFFact, xs2, ys2, zs2)
                    ElseIf DXSystem.OrthoView = 0 Then
                        Dim sFFact As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, sFFact, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, sFFact, xs2, ys2, zs2)
                    Else
                        Dim sFFact As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, sFFact, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, sFFact, xs2, ys2, zs2)
                        If zs1 > Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear Then
                            zs1 = Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear
                        End If
                        If zs2 > Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear Then
                            zs2 = Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear
                        End If
                    End If
                    ' The yellow starting value is replaced at once by the colour from row 7.
                    Dim sdxColor As SharpDX.Color4 = New SharpDX.Color4(New SharpDX.Vector4(1.0F, 1.0F, 0.0F, 1.0F))
                    sdxColor = Me.ConveryIntegerColor2SharpColor(CType(Me.DXBoundingBoxLines(7, i), Integer))

                    With LinePt(2 * i - 2)
                        .clr = sdxColor
                        .x = CType(xs1, Single)
                        .y = CType(ys1, Single)
                        .z = CType(zs1, Single)
                    End With

                    With LinePt(2 * i - 1)
                        .clr = sdxColor
                        .x = CType(xs2, Single)
                        .y = CType(ys2, Single)
                        .z = CType(zs2, Single)
                    End With

                Next
                Me.InitializeBoundingBoxLines(LinePt, Nothing)
            End If
        End Function

#End Region

#Region "Legend Lines"
        ''' <summary>
        ''' DXLegendLines columns are 1-based; rows 1, 2 and 4, 5 are used as the pixel ends of each
        ''' legend line and row 7 as its colour.
        ''' </summary>
        Public DXNumberLegendLines As Int32
        Public DXLegendLines(,) As Single

        Public Function CreateLegendLines() As Boolean
            Dim LinePt As Lines.ModelFormat()

            Dim LineUnShaddedPt As UnShaddedAreas.ModelFormat()


            ClearLegendLines()
            If DXNumberLegendLines <= 0 Then
                ClearLegendLines()

            Else
                ReDim LinePt(DXNumberLegendLines * 2 - 1)
                Dim sdxScreenContrlol As Global.System.Windows.Forms.Control
                If DXSystem.UsingPictureBox Then
                    sdxScreenContrlol = DXSystem.MainPicture
                Else
                    sdxScreenContrlol = DXSystem.MainForm
                End If
                Dim iWidth As Single = sdxScreenContrlol.Width
                Dim iHeight As Single = sdxScreenContrlol.Height
                For i = 1 To DXNumberLegendLines
                    Dim x1 As Double = Me.DXLegendLines(1, i)
                    Dim y1 As Double = Me.DXLegendLines(2, i)

                    Dim x2 As Double = Me.DXLegendLines(4, i)
                    Dim y2 As Double = Me.DXLegendLines(5, i)
                    Dim xs1 As Double
                    Dim ys1 As Double
                    Dim zs1 As Double
                    Dim xs2 As Double
                    Dim ys2 As Double
                    Dim zs2 As Double
                    If DXSystem.OrthoView = 0 AndAlso DXSystem.Perspective Then
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)
                    ElseIf DXSystem.OrthoView = 0 Then
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)
                    Else
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)
                        If zs1 > Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear Then
                            zs1 = Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear
                        End If
                        If zs2 > Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear Then
                            zs2 = Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear
                        End If
                    End If
                    Dim sdxColor As SharpDX.Color4 = New SharpDX.Color4(New SharpDX.Vector4(1.0F, 1.0F, 0.0F, 1.0F))
                    sdxColor = Me.ConveryIntegerColor2SharpColor(CType(Me.DXLegendLines(7, i), Int32))

                    With LinePt(2 * i - 2)
                        .clr = sdxColor
                        .x = CType(xs1, Single)
                        .y = CType(ys1, Single)
                        .z = CType(zs1, Single)
                    End With

                    With LinePt(2 * i - 1)
                        .clr = sdxColor
                        .x = CType(xs2, Single)
                        .y = CType(ys2, Single)
                        .z = CType(zs2, Single)
                    End With

                Next
                ' Example with two lines, (0, 0)-(10, 0) and then (10, 5)-(0, 5): A, B, C and D
                ' are the rectangle's corners in order, and the two triangles cover it. If the
                ' second line ran the other way, the triangles would overlap and leave part of the
                ' quad uncovered.
                Dim n = -1
                ' Six vertices per pair, so for an even line count N the areas array holds N/2×6
                ' entries.
                ReDim LineUnShaddedPt(CInt(DXNumberLegendLines / 2) * 6 - 1)
                For i = 1 To CInt(DXNumberLegendLines / 2)
                    n += 1
                    With LineUnShaddedPt(n)
                        .x = LinePt(4 * i - 4).x
                        .y = LinePt(4 * i - 4).y
                        .z = LinePt(4 * i - 4).z
                        .clr = LinePt(4 * i - 4).clr
                    End With
                    n += 1
                    With LineUnShaddedPt(n)
                        .x = LinePt(4 * i - 3).x
                        .y = LinePt(4 * i - 3).y
                        .z = LinePt(4 * i - 3).z
                        .clr = LinePt(4 * i - 3).clr
                    End With
                    n += 1
                    With LineUnShaddedPt(n)
                        .x = LinePt(4 * i - 2).x
                        .y = LinePt(4 * i - 2).y
                        .z = LinePt(4 * i - 2).z
                        .clr = LinePt(4 * i - 2).clr
                    End With

                    n += 1
                    With LineUnShaddedPt(n)
                        .x = LinePt(4 * i - 1).x
                        .y = LinePt(4 * i - 1).y
                        .z = LinePt(4 * i - 1).z
                        .clr = LinePt(4 * i - 1).clr
                    End With
                    n += 1
                    With LineUnShaddedPt(n)
                        .x = LinePt(4 * i - 2).x
                        .y = LinePt(4 * i - 2).y
                        .z = LinePt(4 * i - 2).z
                        .clr = LinePt(4 * i - 2).clr
                    End With
                    n += 1
                    With LineUnShaddedPt(n)
                        .x = LinePt(4 * i - 4).x
                        .y = LinePt(4 * i - 4).y
                        .z = LinePt(4 * i - 4).z
                        .clr = LinePt(4 * i - 4).clr
                    End With
                Next
                Me.InitializeLegendLines(LinePt, Nothing)
                Me.InitializeUnShaddedLegendAreas(LineUnShaddedPt, Nothing)
            End If

        End Function

#End Region

#Region "Selection Lines"
        Public DXNumberSelectionLines As Int32
        Public DXSelectionLines(,) As Single

        ''' <summary>
        ''' Rebuilds the selection lines from DXSelectionLines, whose rows 1–6 are the world ends,
        ''' in the given colour. Ends are projected and then unprojected at the small fixed depth.
        ''' When OrthoView is not 0, z is held at no more than camera Z minus a tenth of the
        ''' camera-to-focus Z distance.
        ''' </summary>
        Public Function CreateSelectionLines(ByVal inColor As Int32) As Boolean
            Dim LinePt As Lines.ModelFormat()
            ClearSelectionLines()
            If DXNumberSelectionLines <= 0 Then
                ClearSelectionLines()

            Else
                ReDim LinePt(DXNumberSelectionLines * 2 - 1)
                Dim sdxScreenContrlol As Global.System.Windows.Forms.Control
                If DXSystem.UsingPictureBox Then
                    sdxScreenContrlol = DXSystem.MainPicture
                Else
                    sdxScreenContrlol = DXSystem.MainForm
                End If
                Dim iWidth As Single = sdxScreenContrlol.Width
                Dim iHeight As Single = sdxScreenContrlol.Height
                For i = 1 To DXNumberSelectionLines
                    Dim x1 As Double
                    Dim y1 As Double
                    Dim z1 As Double
                    Dim x2 As Double
                    Dim y2 As Double
                    Dim z2 As Double

                    TransformRealToScreen(DXSelectionLines(1, i), DXSelectionLines(2, i), DXSelectionLines(3, i), x1, y1, z1)
                    TransformRealToScreen(DXSelectionLines(4, i), DXSelectionLines(5, i), DXSelectionLines(6, i), x2, y2, z2)
                    Dim xs1 As Double
                    Dim ys1 As Double
                    Dim zs1 As Double
                    Dim xs2 As Double
                    Dim ys2 As Double
                    Dim zs2 As Double
                    If DXSystem.OrthoView = 0 AndAlso DXSystem.Perspective Then
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)
                    ElseIf DXSystem.OrthoView = 0 Then
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)
                    Else
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)
                        ' Example: camera Z -10 and focus Z 0 give dist 1, so any z above -11 is
                        ' set to -11.
                        Dim dist As Double = Math.Abs(Me.Camera.GetPosition.Z - Me.Camera.GetFocus.Z) / 10
                        If zs1 > Me.Camera.GetPosition.Z - dist Then
                            zs1 = Me.Camera.GetPosition.Z - dist
                        End If
                        If zs2 > Me.Camera.GetPosition.Z - dist Then
                            zs2 = Me.Camera.GetPosition.Z - dist
                        End If
                    End If
                    Dim sdxColor As SharpDX.Color4
                    sdxColor = Me.ConveryIntegerColor2SharpColor(inColor)

                    With LinePt(2 * i - 2)
                        .clr = sdxColor
                        .x = CType(xs1, Single)
                        .y = CType(ys1, Single)
                        .z = CType(zs1, Single)
                    End With

                    With LinePt(2 * i - 1)
                        .clr = sdxColor
                        .x = CType(xs2, Single)
                        .y = CType(ys2, Single)
                        .z = CType(zs2, Single)
                    End With

                Next
                Me.InitializeSelectionLines(LinePt, Nothing)
            End If

        End Function

        ''' <summary>
        ''' Same as the overload above, but always in magenta (1, 0, 1, 1).
        ''' </summary>
        Public Function CreateSelectionLines() As Boolean
            Dim LinePt As Lines.ModelFormat()
            ClearSelectionLines()
            If DXNumberSelectionLines <= 0 Then
                ClearSelectionLines()

            Else
                ReDim LinePt(DXNumberSelectionLines * 2 - 1)
                Dim sdxScreenContrlol As Global.System.Windows.Forms.Control
                If DXSystem.UsingPictureBox Then
                    sdxScreenContrlol = DXSystem.MainPicture
                Else
                    sdxScreenContrlol = DXSystem.MainForm
                End If
                Dim iWidth As Single = sdxScreenContrlol.Width
                Dim iHeight As Single = sdxScreenContrlol.Height
                For i = 1 To DXNumberSelectionLines
                    Dim x1 As Double
                    Dim y1 As Double
                    Dim z1 As Double
                    Dim x2 As Double
                    Dim y2 As Double
                    Dim z2 As Double

                    TransformRealToScreen(DXSelectionLines(1, i), DXSelectionLines(2, i), DXSelectionLines(3, i), x1, y1, z1)
                    TransformRealToScreen(DXSelectionLines(4, i), DXSelectionLines(5, i), DXSelectionLines(6, i), x2, y2, z2)
                    Dim xs1 As Double
                    Dim ys1 As Double
                    Dim zs1 As Double
                    Dim xs2 As Double
                    Dim ys2 As Double
                    Dim zs2 As Double
                    If DXSystem.OrthoView = 0 AndAlso DXSystem.Perspective Then
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)
                    ElseIf DXSystem.OrthoView = 0 Then
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)
                    Else
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)
                        Dim dist As Double = Math.Abs(Me.Camera.GetPosition.Z - Me.Camera.GetFocus.Z) / 10
                        If zs1 > Me.Camera.GetPosition.Z - dist Then
                            zs1 = Me.Camera.GetPosition.Z - dist
                        End If
                        If zs2 > Me.Camera.GetPosition.Z - dist Then
                            zs2 = Me.Camera.GetPosition.Z - dist
                        End If
                    End If
                    Dim sdxColor As SharpDX.Color4
                    sdxColor = New SharpDX.Color4(New SharpDX.Vector4(1.0F, 0.0F, 1.0F, 1.0F))

                    With LinePt(2 * i - 2)
                        .clr = sdxColor
                        .x = CType(xs1, Single)
                        .y = CType(ys1, Single)
                        .z = CType(zs1, Single)
                    End With

                    With LinePt(2 * i - 1)
                        .clr = sdxColor
                        .x = CType(xs2, Single)
                        .y = CType(ys2, Single)
                        .z = CType(zs2, Single)
                    End With

                Next
                Me.InitializeSelectionLines(LinePt, Nothing)
            End If

        End Function

        ''' <summary>
        ''' Shuts down and removes every selection buffer; the DXSelectionLines table is left as it
        ''' is.
        ''' </summary>
        Public Function ClearSelectionLines() As Boolean
            For Each l As Lines In m_SelectionLines
                l.Shutdown()
            Next
            m_SelectionLines.Clear()
        End Function


        ''' <summary>
        ''' Builds a right-handed orthographic projection the size of the host control in pixels,
        ''' centred on 0, with the configured near and far depths. Example: an 800×600 control gives
        ''' left -400, right 400, bottom -300 and top 300.
        ''' </summary>
        Private Function GetProjectionMatrixForSelectionLines() As Matrix
            Dim screenWidth As Single
            Dim screenheight As Single


            Dim sdxScreenContrlol As Global.System.Windows.Forms.Control
            If DXSystem.UsingPictureBox Then
                sdxScreenContrlol = DXSystem.MainPicture
            Else
                sdxScreenContrlol = DXSystem.MainForm
            End If
            screenWidth = sdxScreenContrlol.Width
            screenheight = sdxScreenContrlol.Height

            Dim x1 As Double
            Dim y1 As Double
            Dim z1 As Double
            TransformScreenToReal(0, 0, 1, x1, y1, z1)
            Dim x2 As Double
            Dim y2 As Double
            Dim z2 As Double
            TransformScreenToReal(screenWidth, 0, 1, x2, y2, z2)
            Dim x3 As Double
            Dim y3 As Double
            Dim z3 As Double
            TransformScreenToReal(screenWidth, screenheight, 1, x3, y3, z3)
            Dim x4 As Double
            Dim y4 As Double
            Dim z4 As Double
            TransformScreenToReal(0, screenheight, 1, x4, y4, z4)

            Dim clientCenterX As Single = 0.0F
            Dim clientCenterY As Single = 0.0F
            Dim sizeX As Single = screenWidth
            Dim sizeY As Single = screenheight

            Dim left As Single = clientCenterX - (sizeX / 2)
            Dim right As Single = clientCenterX + (sizeX / 2)
            Dim top As Single = clientCenterY + (sizeY / 2)
            Dim bottom As Single = clientCenterY - (sizeY / 2)

            Return Matrix.OrthoOffCenterRH(left, right, bottom, top, DXSystem.Configuration.ScreenNear, DXSystem.Configuration.ScreenDepth)
        End Function

        ''' <summary>
        ''' Right-handed look-at matrix from the camera position to its focus, with +Y as up.
        ''' </summary>
        Private Function GetViewMatrixForSelectionLines() As Matrix
            Dim sdxScreenContrlol As Global.System.Windows.Forms.Control
            If DXSystem.UsingPictureBox Then
                sdxScreenContrlol = DXSystem.MainPicture
            Else
                sdxScreenContrlol = DXSystem.MainForm
            End If
            Dim iWidth As Single = sdxScreenContrlol.Width
            Dim iHeight As Single = sdxScreenContrlol.Height
            Dim sdxEye As New Vector3(Camera.PositionX, Camera.PositionY, Camera.PositionZ)
            Dim sdxLookAt As New Vector3(Camera.FocusX, Camera.FocusY, Camera.FocusZ)
            Dim sdxUp As New Vector3(0, 1, 0)
            Return Matrix.LookAtRH(sdxEye, sdxLookAt, sdxUp)
        End Function


        ''' <summary>
        ''' GDI+ path for the selection: projects each line to pixels and draws them all with colour
        ''' 255, which ConvertIntegerToColor reads as red, at width 1. Returns False when there are
        ''' no lines.
        ''' </summary>
        Public Function DrawAllSelectionLines() As Boolean

            If DXNumberSelectionLines <= 0 Then

                Return False
            End If

            Dim X1(), Y1(), X2(), Y2() As Single
            Dim Clr() As Int32
            Dim Width() As Single

            ' The upper bound equals the count, so entries 1 to the count line up with the 1-based
            ' table.
            ReDim X1(DXNumberSelectionLines)
            ReDim Y1(DXNumberSelectionLines)
            ReDim X2(DXNumberSelectionLines)
            ReDim Y2(DXNumberSelectionLines)
            ReDim Clr(DXNumberSelectionLines)
            ReDim Width(DXNumberSelectionLines)
            For i = 1 To DXNumberSelectionLines
                Dim sx1 As Double
                Dim sy1 As Double
                Dim sz1 As Double
                Dim sx2 As Double
                Dim sy2 As Double
                Dim sz2 As Double

                TransformRealToScreen(DXSelectionLines(1, i), DXSelectionLines(2, i), DXSelectionLines(3, i), sx1, sy1, sz1)
                TransformRealToScreen(DXSelectionLines(4, i), DXSelectionLines(5, i), DXSelectionLines(6, i), sx2, sy2, sz2)

                X1(i) = CType(sx1, Single)
                Y1(i) = CType(sy1, Single)
                X2(i) = CType(sx2, Single)
                Y2(i) = CType(sy2, Single)
                Clr(i) = 255
                Width(i) = 1
            Next

            DrawSelectionLines(DXNumberSelectionLines, X1, Y1, X2, Y2, Clr, Width)
        End Function
        ''' <summary>
        ''' Pen colour and width are set again for each segment. The loop runs to UBound(x1) rather
        ''' than tot, so tot only guards the empty case.
        ''' </summary>
        Public Function DrawSelectionLines(ByVal tot As Int32, ByVal x1() As Single, ByVal y1() As Single, _
                                 ByVal x2() As Single, ByVal y2() As Single, _
                                  ByVal clr() As Int32, ByVal width() As Single) As Boolean

            If tot <= 0 Then
                Return False
            End If

            CreateGraphics()
            Dim drColor As Global.System.Drawing.Color = ConvertIntegerToColor(clr(1))
            Dim drColorPen As Global.System.Drawing.Pen = New Global.System.Drawing.Pen(drColor, width(1))
            For i = 1 To UBound(x1)
                drColorPen.Color = ConvertIntegerToColor(clr(i))
                drColorPen.Width = width(i)
                Grap.DrawLine(drColorPen, x1(i), y1(i), x2(i), y2(i))
            Next
            drColorPen.Dispose()
            Grap.Flush(Global.System.Drawing.Drawing2D.FlushIntention.Sync)

        End Function
#End Region

#Region "Temp Handle Lines and Texts"

        ''' <summary>
        ''' DXHandleLines columns are 1-based: rows 1–6 hold the ends, row 7 the colour, and row 8 a
        ''' flag where -1 means the ends are already in pixels.
        ''' </summary>
        Public DXNumberHandleLines As Int32
        Public DXHandleLines(,) As Double
        ''' <summary>
        ''' Handle texts, with their coordinates in DXHandleTextsCoord;
        ''' DXInitializeHandleLinesAndTexts resets them.
        ''' </summary>
        Public DXNumberHandleTexts As Int32
        Public DXHandleTexts() As String
        Public DXHandleTextsCoord(,) As Double


        Public DXNumberHandleAreas As Int32
        ''' <summary>
        ''' initialize gives each coordinate array upper bound 3, four slots per triangle.
        ''' </summary>
        Public Structure DXTriangleX
            Public x() As Single
            Public y() As Single
            Public z() As Single
            Public Sub initialize()
                ReDim x(3)
                ReDim y(3)
                ReDim z(3)
            End Sub
        End Structure

        ''' <summary>
        ''' A group of triangles sharing one colour, alpha and screen flag; initialize leaves a
        ''' single slot, index 0.
        ''' </summary>
        Public Structure DXTriangleCollectionX
            Public clr As Int32
            Public alpha As Int32
            Public IsScreen As Boolean
            Public TotalTriangles As Int32
            Public Triangles() As DXTriangleX
            Public Sub initialize()
                ReDim Triangles(0)
            End Sub
        End Structure
        Public DXHandleAreas() As DXTriangleCollectionX

        ''' <summary>
        ''' Resets the handle lines, texts and areas to empty tables with upper bound 0 and shuts
        ''' down the handle line buffers. ReDim Preserve keeps column 0 of the old line and text
        ''' tables, and on the first call, when the arrays are Nothing, it simply creates them.
        ''' </summary>
        Public Function DXInitializeHandleLinesAndTexts() As Boolean
            DXNumberHandleLines = 0
            ReDim Preserve DXHandleLines(8, DXNumberHandleLines)

            DXNumberHandleTexts = 0
            ReDim Preserve DXHandleTexts(0)
            ReDim Preserve DXHandleTextsCoord(8, DXNumberHandleTexts)

            DXNumberHandleAreas = 0
            ReDim DXHandleAreas(0)
            ClearTempHandleLines()
        End Function
#End Region

#Region "Temp Handle Lines calculations"
        Public Function ClearTempHandleLines() As Boolean
            For Each l As Lines In m_TempHandleLines
                l.Shutdown()
            Next
            m_TempHandleLines.Clear()
        End Function


        ''' <summary>
        ''' Rebuilds the handle line buffer from DXHandleLines. Entries flagged -1 in row 8 are
        ''' taken as pixels and the others are projected; all of them are then unprojected at the
        ''' small fixed depth, with the same z limit as the bounding box when OrthoView is not 0.
        ''' </summary>
        Public Function CreateSelectionTempHandleLines() As Boolean
            ClearTempHandleLines()
            If DXNumberHandleLines <= 0 Then
                ClearTempHandleLines()

            Else
                Dim LinePt As Lines.ModelFormat()
                ReDim LinePt(DXNumberHandleLines * 2 - 1)
                Dim sdxScreenContrlol As Global.System.Windows.Forms.Control
                If DXSystem.UsingPictureBox Then
                    sdxScreenContrlol = DXSystem.MainPicture
                Else
                    sdxScreenContrlol = DXSystem.MainForm
                End If
                Dim iWidth As Single = sdxScreenContrlol.Width
                Dim iHeight As Single = sdxScreenContrlol.Height

                For i = 1 To DXNumberHandleLines
                    Dim x1 As Double
                    Dim y1 As Double
                    Dim z1 As Double
                    Dim x2 As Double
                    Dim y2 As Double
                    Dim z2 As Double
                    If Me.DXHandleLines(8, i) <> -1 Then
                        TransformRealToScreen(Me.DXHandleLines(1, i), Me.DXHandleLines(2, i), Me.DXHandleLines(3, i), x1, y1, z1)
                        TransformRealToScreen(Me.DXHandleLines(4, i), Me.DXHandleLines(5, i), Me.DXHandleLines(6, i), x2, y2, z2)
                    Else
                        x1 = Me.DXHandleLines(1, i)
                        y1 = Me.DXHandleLines(2, i)
                        z1 = Me.DXHandleLines(3, i)
                        x2 = Me.DXHandleLines(4, i)
                        y2 = Me.DXHandleLines(5, i)
                        z2 = Me.DXHandleLines(6, i)
                    End If

                    Dim xs1 As Double
                    Dim ys1 As Double

                    Dim zs1 As Double
                    Dim xs2 As Double
                    Dim ys2 As Double
                    Dim zs2 As Double
                    If DXSystem.OrthoView = 0 AndAlso DXSystem.Perspective Then
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)
                    ElseIf DXSystem.OrthoView = 0 Then
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)
                    Else
                        Dim f1 As Single = DXSystem.Configuration.ScreenNear / DXSystem.Configuration.ScreenDepth * 2
                        TransformScreenToReal(x1, y1, f1, xs1, ys1, zs1)
                        TransformScreenToReal(x2, y2, f1, xs2, ys2, zs2)

                        If zs1 > Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear Then
                            zs1 = Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear
                        End If
                        If zs2 > Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear Then
                            zs2 = Me.Camera.GetPosition.Z - 10 * DXSystem.Configuration.ScreenNear
                        End If
                    End If
                    Dim sdxColor As SharpDX.Color4 = New SharpDX.Color4(New SharpDX.Vector4(1.0F, 1.0F, 0.0F, 1.0F))
                    sdxColor = Me.ConveryIntegerColor2SharpColor(CType(Me.DXHandleLines(7, i), Int32))


                    With LinePt(2 * i - 2)
                        .clr = sdxColor
                        .x = CType(xs1, Single)
                        .y = CType(ys1, Single)
                        .z = CType(zs1, Single)
                    End With

                    With LinePt(2 * i - 1)
                        .clr = sdxColor
                        .x = CType(xs2, Single)
                        .y = CType(ys2, Single)
                        .z = CType(zs2, Single)
                    End With

                Next
                Me.InitializeTempHandleLines(LinePt, Nothing)
            End If
        End Function

#End Region

#Region " Shutdown "

        ''' <summary>
        ''' Calls Dispose on every shader, the floor model and the render texture without checking
        ''' for Nothing. It expects full initialization, including the depth shader. The shadow
        ''' shader, which only InitializeShadowShader makes, is shut down when it exists.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose

            ' Release the Direct3D object.
            m_D3D.Dispose()

            m_FloorModel.Dispose()

            m_LightShader.Dispose()
            m_SpotLightShader.Dispose()
            m_ColorShader.Dispose()

            m_ReflectionShader.Dispose()
            m_TextureShader.Dispose()
            m_RenderTexture.Dispose()

            m_DepthShader.Dispose()
            If m_ShadowShader IsNot Nothing Then
                m_ShadowShader.Shuddown()
            End If
            ' Buffers here are disposed rather than shut down as in Clear and Shutdown, and the
            ' lists are kept but emptied.
            For Each model As Model In m_Models
                model.Dispose()
            Next
            m_Models.Clear()

            For Each model As Lines In m_Lines
                model.Dispose()
            Next
            m_Lines.Clear()

            For Each model As Lines In m_FrameLines
                model.Dispose()
            Next
            m_FrameLines.Clear()

            For Each model As Lines In m_BoundingBoxLines
                model.Dispose()
            Next
            m_BoundingBoxLines.Clear()

            For Each model As Lines In m_GridLines
                model.Dispose()
            Next
            m_GridLines.Clear()

            For Each model As Lines In m_TempLines
                model.Dispose()
            Next
            m_TempLines.Clear()

            For Each model As Lines In m_LegendLines
                model.Dispose()
            Next
            m_LegendLines.Clear()

            For Each model As Lines In m_SelectionLines
                model.Dispose()
            Next
            m_SelectionLines.Clear()

            For Each model As Lines In m_TempHandleLines
                model.Dispose()
            Next
            m_TempHandleLines.Clear()

            For Each model As UnShaddedAreas In m_UnShaddedAreas
                model.Dispose()
            Next
            m_UnShaddedAreas.Clear()

            For Each model As UnShaddedAreas In m_UnShaddedFrameAreas
                model.Dispose()
            Next
            m_UnShaddedFrameAreas.Clear()

            For Each model As UnShaddedAreas In m_UnShaddedLegendAreas
                model.Dispose()
            Next
            m_UnShaddedLegendAreas.Clear()

            For Each model As Points In m_Points
                model.Dispose()
            Next
            m_Points.Clear()

            If FontBatch IsNot Nothing Then
                FontBatch.Dispose()
            End If

        End Sub

#End Region

    End Class

End Namespace
