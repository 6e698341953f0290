' Builds and runs a Direct3D 11 rendering setup through SharpDX: a device, a swap chain, a
' back-buffer view, a depth buffer, and the fixed depth, raster and blend states that a renderer
' switches between, plus per-frame clear and present. Initialize runs in two phases.
' InitializeForDXGIFormat creates and then releases a trial device to prove a sample count (8,
' then 4, or 1 when multisampling is off) and to capture the refresh rate and adapter facts. The
' chosen overload then builds the real device with the first settings that worked. InitializeOld
' and InitializeOld1 do the same in one pass, with 4 samples and a reference-driver fallback.
' Failure messages accumulate in the caller's ByRef string array through AddOutput, and
' BeginScene, EndScene and the Turn methods all go through DeviceContext, so one initializer must
' have succeeded before they are called.
Imports SharpDX
Imports SharpDX.DXGI
Imports SharpDX.Direct3D
Imports SharpDX.Direct3D11
Imports ZENLELIX.ZenvoTia.DX11.System

Namespace DX11.Graphics

''' <summary>
''' Owns every Direct3D object the renderer draws through. Public getters let other code bind the
''' device, context, matrices and states, while the setters for Device, DeviceContext, the video
''' card facts and the three matrices are private, so only code inside this class fills them.
''' </summary>
Public Class DX11
    Implements ICloneable
    Implements IDisposable


    ''' <summary>
    ''' Private flag copied from the shared SystemConfiguration setting at the start of every
    ''' initializer. InitializeForDXGIFormat reads it to decide whether to look up a refresh rate,
    ''' and EndScene reads it to choose the present interval.
    ''' </summary>
    Private m_VerticalSyncEnabled As Boolean
    Private Property VerticalSyncEnabled() As Boolean
        Get
            Return m_VerticalSyncEnabled
        End Get
        Set(value As Boolean)
            m_VerticalSyncEnabled = value
        End Set
    End Property
    ''' <summary>
    ''' Dedicated video memory of adapter 0 in megabytes, written during initialization; it keeps
    ''' its previous value, 0 on a fresh instance, if the conversion throws, because that exception
    ''' is swallowed.
    ''' </summary>
    Private m_VideoCardMemory As Integer
    Public Property VideoCardMemory() As Integer
        Get
            Return m_VideoCardMemory
        End Get
        Private Set(value As Integer)
            m_VideoCardMemory = value
        End Set
    End Property
    ''' <summary>
    ''' Description text of adapter 0, overwritten by each trial in InitializeForDXGIFormat and by
    ''' each Old initializer, so after several trials it holds the value read by the last one.
    ''' </summary>
    Private m_VideoCardDescription As String
    Public Property VideoCardDescription() As String
        Get
            Return m_VideoCardDescription
        End Get
        Private Set(value As String)
            m_VideoCardDescription = value
        End Set
    End Property
    ''' <summary>
    ''' Created by an initializer with one buffer and the Discard swap effect; Shutdown and Dispose
    ''' take it out of full screen before releasing it.
    ''' </summary>
    Private m_SwapChain As SharpDX.DXGI.SwapChain
    Public Property SwapChain() As SharpDX.DXGI.SwapChain
        Get
            Return m_SwapChain
        End Get
        Set(value As SharpDX.DXGI.SwapChain)
            m_SwapChain = value
        End Set
    End Property
    ''' <summary>
    ''' Every view, buffer and state in this class is created against this device, so it has to
    ''' exist before any of them is built and be released after them, which is the order Shutdown
    ''' keeps.
    ''' </summary>
    Private m_Device As SharpDX.Direct3D11.Device
    Public Property Device() As SharpDX.Direct3D11.Device
        Get
            Return m_Device
        End Get
        Private Set(value As SharpDX.Direct3D11.Device)
            m_Device = value
        End Set
    End Property
    ''' <summary>
    ''' Immediate context of Device; all binding, clearing, viewport and state switching in this
    ''' class is issued through it.
    ''' </summary>
    Private m_DeviceContext As SharpDX.Direct3D11.DeviceContext
    Public Property DeviceContext() As SharpDX.Direct3D11.DeviceContext
        Get
            Return m_DeviceContext
        End Get
        Private Set(value As SharpDX.Direct3D11.DeviceContext)
            m_DeviceContext = value
        End Set
    End Property
    ''' <summary>
    ''' View over buffer 0 of the swap chain. BeginScene clears it, and SetBackBufferRenderTarget
    ''' binds it again together with DepthStencilView.
    ''' </summary>
    Private m_RenderTargetView As SharpDX.Direct3D11.RenderTargetView
    Public Property RenderTargetView() As SharpDX.Direct3D11.RenderTargetView
        Get
            Return m_RenderTargetView
        End Get
        Set(value As SharpDX.Direct3D11.RenderTargetView)
            m_RenderTargetView = value
        End Set
    End Property
    ''' <summary>
    ''' D24_UNorm_S8_UInt texture sized to the configured width and height, made with the same
    ''' sample count and quality as the swap chain, because a render target and a depth buffer bound
    ''' together must match in sampling.
    ''' </summary>
    Private m_DepthStencilBuffer As SharpDX.Direct3D11.Texture2D
    Public Property DepthStencilBuffer() As SharpDX.Direct3D11.Texture2D
        Get
            Return m_DepthStencilBuffer
        End Get
        Set(value As SharpDX.Direct3D11.Texture2D)
            m_DepthStencilBuffer = value
        End Set
    End Property
    ''' <summary>
    ''' Depth-testing state used for 3D drawing; it is bound during initialization, and
    ''' TurnZBufferOn binds it again after TurnZBufferOff.
    ''' </summary>
    Private m_DepthStencilState As SharpDX.Direct3D11.DepthStencilState
    Public Property DepthStencilState() As SharpDX.Direct3D11.DepthStencilState
        Get
            Return m_DepthStencilState
        End Get
        Set(value As SharpDX.Direct3D11.DepthStencilState)
            m_DepthStencilState = value
        End Set
    End Property
    ''' <summary>
    ''' View over DepthStencilBuffer, bound next to RenderTargetView; BeginScene clears only its
    ''' depth part.
    ''' </summary>
    Private m_DepthStencilView As SharpDX.Direct3D11.DepthStencilView
    Public Property DepthStencilView() As SharpDX.Direct3D11.DepthStencilView
        Get
            Return m_DepthStencilView
        End Get
        Set(value As SharpDX.Direct3D11.DepthStencilView)
            m_DepthStencilView = value
        End Set
    End Property
    ''' <summary>
    ''' Rasterizer state currently bound. TurnOnDepthBias and TurnOffDepthBias dispose it and store
    ''' a new one, so any reference to the old object taken elsewhere points at a released state
    ''' after those calls.
    ''' </summary>
    Private m_RasterState As SharpDX.Direct3D11.RasterizerState
    Public Property RasterState() As SharpDX.Direct3D11.RasterizerState
        Get
            Return m_RasterState
        End Get
        Set(value As SharpDX.Direct3D11.RasterizerState)
            m_RasterState = value
        End Set
    End Property
    ''' <summary>
    ''' Right-handed perspective projection made at initialization from the configured near and far
    ''' planes; SetProjectMatrix is the only public way to replace it.
    ''' </summary>
    Private m_ProjectionMatrix As SharpDX.Matrix
    Public Property ProjectionMatrix() As SharpDX.Matrix
        Get
            Return m_ProjectionMatrix
        End Get
        Private Set(value As SharpDX.Matrix)
            m_ProjectionMatrix = value
        End Set
    End Property
    ''' <summary>
    ''' Set to the identity matrix by every initializer.
    ''' </summary>
    Private m_WorldMatrix As SharpDX.Matrix
    Public Property WorldMatrix() As SharpDX.Matrix
        Get
            Return m_WorldMatrix
        End Get
        Private Set(value As SharpDX.Matrix)
            m_WorldMatrix = value
        End Set
    End Property
    ''' <summary>
    ''' Right-handed orthographic projection whose volume spans the configured width and height in
    ''' the same units, meant for 2D drawing with depth testing off.
    ''' </summary>
    Private m_OrthoMatrix As SharpDX.Matrix
    Public Property OrthoMatrix() As SharpDX.Matrix
        Get
            Return m_OrthoMatrix
        End Get
        Private Set(value As SharpDX.Matrix)
            m_OrthoMatrix = value
        End Set
    End Property
    Private m_DX As Single
    Public Property DX() As Single
        Get
            Return m_DX
        End Get
        Set(value As Single)
            m_DX = value
        End Set
    End Property
    Private m_DY As Single
    Public Property DY() As Single
        Get
            Return m_DY
        End Get
        Set(value As Single)
            m_DY = value
        End Set
    End Property
    ''' <summary>
    ''' Variant of the depth-stencil state with depth testing off and stencil on; TurnZBufferOff
    ''' binds it.
    ''' </summary>
    Private m_depthDisabledStencilState As SharpDX.Direct3D11.DepthStencilState
    Public Property depthDisabledStencilState() As SharpDX.Direct3D11.DepthStencilState
        Get
            Return m_depthDisabledStencilState
        End Get
        Set(value As SharpDX.Direct3D11.DepthStencilState)
            m_depthDisabledStencilState = value
        End Set
    End Property
    ''' <summary>
    ''' Source-alpha blending on render target 0; TurnOnAlphaBlending binds it.
    ''' </summary>
    Private m_alphaEnableBlendingState As SharpDX.Direct3D11.BlendState
    Public Property alphaEnableBlendingState() As SharpDX.Direct3D11.BlendState
        Get
            Return m_alphaEnableBlendingState
        End Get
        Set(value As SharpDX.Direct3D11.BlendState)
            m_alphaEnableBlendingState = value
        End Set

    End Property
    ''' <summary>
    ''' Built from the same description as the enabled state with only IsBlendEnabled cleared, so
    ''' switching between the two changes nothing else about output merging.
    ''' </summary>
    Private m_alphaDisableBlendingState As SharpDX.Direct3D11.BlendState
    Public Property alphaDisableBlendingState() As SharpDX.Direct3D11.BlendState
        Get
            Return m_alphaDisableBlendingState
        End Get
        Set(value As SharpDX.Direct3D11.BlendState)
            m_alphaDisableBlendingState = value
        End Set
    End Property
    ''' <summary>
    ''' Records which sampling path initialization took; TurnOnDepthBias reads the field so that its
    ''' rebuilt rasterizer state keeps the same antialiased-line setting.
    ''' </summary>
    Private m_DoMultiSampling As Boolean
    Public Property DoMultiSampling() As Boolean
        Get
            Return m_DoMultiSampling
        End Get
        Set(value As Boolean)
            m_DoMultiSampling = value
        End Set
    End Property
    ''' <summary>
    ''' Appends one message by growing the array one slot with ReDim Preserve. A Nothing array first
    ''' becomes one slot long, so the first message lands at index 1 and index 0 stays Nothing. For
    ''' Nothing: ReDim(0) gives UBound 0, count becomes 1, the array grows to two slots, and the
    ''' text goes into slot 1.
    ''' </summary>
    Private Sub AddOutput(ByVal InText As String, ByRef inString() As String)

        If inString Is Nothing Then
            ReDim inString(0)
        End If
        Dim count As Integer
        count = UBound(inString)
        count = count + 1
        ReDim Preserve inString(count)

        inString(count) = InText
    End Sub
    ''' <summary>
    ''' Tries a fixed sequence of format and flag pairs and keeps the first list that
    ''' GetDisplayModeList returns without throwing; each exception only moves it on to the next
    ''' pair. False means every pair threw, and in that case inmodes still holds whatever it held on
    ''' entry.
    ''' </summary>
    Private Function GetDeviceModes(ByRef monitor As SharpDX.DXGI.Output, ByRef inmodes() As ModeDescription) As Boolean
        Try
            inmodes = monitor.GetDisplayModeList(SharpDX.DXGI.Format.R8G8B8A8_UNorm, SharpDX.DXGI.DisplayModeEnumerationFlags.Interlaced)
            Return True
        Catch ex As Exception

        End Try
        Try
            inmodes = monitor.GetDisplayModeList(SharpDX.DXGI.Format.R8G8B8A8_SNorm, SharpDX.DXGI.DisplayModeEnumerationFlags.Interlaced)
            Return True
        Catch ex As Exception

        End Try
        Try
            inmodes = monitor.GetDisplayModeList(SharpDX.DXGI.Format.R8G8B8A8_UInt, SharpDX.DXGI.DisplayModeEnumerationFlags.Interlaced)
            Return True
        Catch ex As Exception

        End Try
        Try
            inmodes = monitor.GetDisplayModeList(SharpDX.DXGI.Format.R8G8B8A8_SInt, SharpDX.DXGI.DisplayModeEnumerationFlags.Interlaced)
            Return True
        Catch ex As Exception

        End Try
        Try
            ' The last two attempts list modes for the depth format D16_UNorm, first with the
            ' Interlaced flag and then with Scaling.
            inmodes = monitor.GetDisplayModeList(SharpDX.DXGI.Format.D16_UNorm, SharpDX.DXGI.DisplayModeEnumerationFlags.Interlaced)
            Return True
        Catch ex As Exception

        End Try
        Try
            inmodes = monitor.GetDisplayModeList(SharpDX.DXGI.Format.D16_UNorm, SharpDX.DXGI.DisplayModeEnumerationFlags.Scaling)
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Single-format listing used by the trial path. If GetDisplayModeList throws, inmodes keeps
    ''' its value on entry, and the caller's Nothing check before the refresh-rate loop deals with
    ''' that case.
    ''' </summary>
    Private Function GetDeviceModes(ByVal fformat As SharpDX.DXGI.Format, ByRef monitor As SharpDX.DXGI.Output, ByRef inmodes() As ModeDescription) As Boolean
        Try
            inmodes = monitor.GetDisplayModeList(fformat, SharpDX.DXGI.DisplayModeEnumerationFlags.Interlaced)
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Tries one back buffer format with one sample Count and Quality. It lists display modes on
    ''' the first adapter's first output, derives the refresh rate into the ByRef rational, records
    ''' the card's memory and description, then creates a hardware device with a swap chain, which
    ''' it releases again. It returns False only when mode listing reports failure or device
    ''' creation throws. An exception while making the depth buffer is not caught here and reaches
    ''' the caller's Catch instead.
    ''' </summary>
    Private Function InitializeForDXGIFormat(ByVal fformat As SharpDX.DXGI.Format, _
                                             ByRef rational As SharpDX.DXGI.Rational, _
                                             ByVal configuration As ZENLELIX.ZenvoTia.DX11.System.SystemConfiguration, _
                                             ByVal windowHandle As IntPtr, _
                                             ByRef inString() As String, _
                                             ByVal Count As Integer, _
                                             ByVal Quality As Integer) As Boolean

        Dim lfactory As SharpDX.DXGI.Factory
        lfactory = New SharpDX.DXGI.Factory()
        ' Adapter 0 and its output 0 are fetched outside any Try, so a machine without them raises
        ' an exception that leaves this method and is handled by the caller's Catch.
        Dim ladapter As SharpDX.DXGI.Adapter = lfactory.GetAdapter(0)
        Dim ladaptoroutput As SharpDX.DXGI.Output = ladapter.GetOutput(0)

        Dim displayModeList() As ModeDescription
        displayModeList = Nothing

        Try
            ' An exception from the listing is swallowed here, leaving displayModeList as Nothing;
            ' the Nothing check further down then keeps the refresh rate at 0/1.
            If Not GetDeviceModes(fformat, ladaptoroutput, displayModeList) Then
                'Missing some minimum modes for this output 
                AddOutput("Unable to create modes", inString)
                Return False
            End If
        Catch ex As Exception

        End Try

        ' rational is ByRef, so the caller builds its own swap chain with the value chosen here.
        ' It is replaced only when vertical sync is on and a listed mode matches the configured
        ' width and height exactly. The first match wins: for a 1920x1080 configuration whose
        ' first 1920x1080 entry is 60000/1001, the result is 60000/1001 even if later entries list
        ' other rates.
        rational = New SharpDX.DXGI.Rational(0, 1)
        If VerticalSyncEnabled Then
            If Not displayModeList Is Nothing Then
                For Each mode1 In displayModeList
                    If mode1.Width = configuration.Width AndAlso mode1.Height = configuration.Height Then
                        rational = New SharpDX.DXGI.Rational(mode1.RefreshRate.Numerator, mode1.RefreshRate.Denominator)
                        Exit For
                    End If
                Next
            End If
        End If

        Dim adapterDscrpn As AdapterDescription
        ' The description is copied out before the adapter is disposed a few lines below, because
        ' a released adapter can no longer be queried.
        adapterDscrpn = ladapter.Description

        Try
            ' Two right shifts by 10 divide by 1024 twice, turning bytes into megabytes:
            ' 1073741824 >> 10 >> 10 = 1024. The shifts come before the conversion to Integer, so
            ' 2 GB or more still fits.
            m_VideoCardMemory = CInt(adapterDscrpn.DedicatedVideoMemory >> 10 >> 10)
        Catch ex As Exception

        End Try

        ' Set on every trial, including trials whose device creation later fails.
        m_VideoCardDescription = adapterDscrpn.Description

        ' The output and the adapter are released before the factory that produced them; none of
        ' the three is needed for device creation, which names no adapter.
        ladaptoroutput.Dispose()
        ladapter.Dispose()
        lfactory.Dispose()

        'Setup the swapchain with all the description
        Dim swapChainDescription As New SwapChainDescription()

        ' These fields must stay identical to the descriptions built by the Initialize overloads.
        ' A field changed there but not here means the trial no longer proves the combination that
        ' the real device uses.
        With swapChainDescription
            ' One buffer with Discard leaves its contents undefined after each Present, which is
            ' consistent with BeginScene clearing the whole target every frame.
            .BufferCount = 1
            .ModeDescription = _
                New ModeDescription(configuration.Width, _
                                    configuration.Height, _
                                    rational, _
                                    fformat)
            .Usage = SharpDX.DXGI.Usage.RenderTargetOutput
            .OutputHandle = windowHandle
            .SampleDescription = New SharpDX.DXGI.SampleDescription(Count, Quality)
            ' Windowed or full screen comes from the shared SystemConfiguration.FullScreen
            ' setting, not from the configuration instance passed in.
            .IsWindowed = Not SystemConfiguration.FullScreen
            .Flags = SharpDX.DXGI.SwapChainFlags.None
            .SwapEffect = SwapEffect.Discard
        End With

        ' Both start as Nothing and are filled only through the ByRef outputs of
        ' CreateWithSwapChain.
        Dim ldevice As SharpDX.Direct3D11.Device = Nothing
        Dim lSwapChain As SharpDX.DXGI.SwapChain = Nothing

        ' Only a hardware driver is tried. An exception here is the expected sign that this sample
        ' count is not available, and the caller reacts by trying the next count.
        Try
            SharpDX.Direct3D11.Device.CreateWithSwapChain( _
                                                        DriverType.Hardware, _
                                                        SharpDX.Direct3D11.DeviceCreationFlags.None, _
                                                        swapChainDescription, _
                                                        ldevice, _
                                                        lSwapChain)

        Catch ex As Exception


            Return False
        End Try

        ' The Using block releases the local back-buffer wrapper once the view exists; the view
        ' keeps its own reference to the texture.
        Using backBuffer = SharpDX.Direct3D11.Resource.FromSwapChain(Of Texture2D)(lSwapChain, 0)
            Me.RenderTargetView = New SharpDX.Direct3D11.RenderTargetView(ldevice, backBuffer)
        End Using

        'The the texture 2d description and set it.
        Dim depthBufferDesc As Texture2DDescription = New Texture2DDescription
        ' Count and Quality are repeated from the swap chain so that the depth buffer can be bound
        ' together with the back buffer. Making it here is part of what the trial proves.
        With depthBufferDesc
            .Width = configuration.Width
            .Height = configuration.Height
            .MipLevels = 1
            .ArraySize = 1
            .Format = SharpDX.DXGI.Format.D24_UNorm_S8_UInt
            .SampleDescription = New SharpDX.DXGI.SampleDescription(Count, Quality)
            .Usage = SharpDX.Direct3D11.ResourceUsage.Default
            .BindFlags = SharpDX.Direct3D11.BindFlags.DepthStencil
            .CpuAccessFlags = SharpDX.Direct3D11.CpuAccessFlags.None
            .OptionFlags = SharpDX.Direct3D11.ResourceOptionFlags.None
        End With

        ' The trial writes through the public properties, so DepthStencilBuffer and
        ' RenderTargetView refer to released objects after this method returns, until the caller
        ' overwrites both when it builds the real device.
        Me.DepthStencilBuffer = _
        New SharpDX.Direct3D11.Texture2D(ldevice, depthBufferDesc)

        ' The try only proves the settings; the caller makes the device again with them, so what
        ' the try made is released.
        Me.DepthStencilBuffer.Dispose()
        ' The view is released before the swap chain whose buffer it wraps, and the device is
        ' released last, after everything created from it.
        Me.RenderTargetView.Dispose()
        lSwapChain.Dispose()
        ldevice.Dispose()
        ' True means this format and sample combination produced a device, swap chain, back-buffer
        ' view and depth buffer on this machine.
        Return True
    End Function
    ''' <summary>
    ''' One-pass initializer. It reads the adapter facts, then asks for B8G8R8A8_UNorm with 4
    ''' samples at quality 0, without any trial first. If the hardware device throws, it falls back
    ''' to the reference driver, then builds the views, states and matrices. Unlike Initialize, it
    ''' turns on alpha-to-coverage and independent blending in both blend states and puts the
    ''' orthographic near plane at 1. Any exception, including one from the fallback, ends in the
    ''' outer Catch, which appends the message, source and stack trace to inString.
    ''' </summary>
    Public Function InitializeOld1(ByVal configuration As ZENLELIX.ZenvoTia.DX11.System.SystemConfiguration, _
                                   ByVal windowHandle As IntPtr, _
                                   ByRef inString() As String) As Boolean


        Try
            Dim lfactory As SharpDX.DXGI.Factory
            Dim ladapter As SharpDX.DXGI.Adapter

            Dim ladaptoroutput As SharpDX.DXGI.Output
            Dim displayModeList() As ModeDescription

            ' Set before the refresh-rate loop below, which reads it.
            m_VerticalSyncEnabled = SystemConfiguration.VerticalSyncEnabled


            lfactory = New SharpDX.DXGI.Factory()

            ladapter = lfactory.GetAdapter(0)

            ladaptoroutput = ladapter.GetOutput(0)

            ' Uses the multi-format listing. A False return exits before any device object exists,
            ' so all properties keep their earlier values.
            If Not GetDeviceModes(ladaptoroutput, displayModeList) Then
                'Missing some minimum modes for this output 
                AddOutput("Unable to create modes", inString)
                Return False
            End If

            Dim rational As SharpDX.DXGI.Rational
            rational = New SharpDX.DXGI.Rational(0, 1)
            If VerticalSyncEnabled Then
                If Not displayModeList Is Nothing Then
                    For Each mode1 In displayModeList
                        If mode1.Width = configuration.Width AndAlso mode1.Height = configuration.Height Then
                            rational = New SharpDX.DXGI.Rational(mode1.RefreshRate.Numerator, mode1.RefreshRate.Denominator)
                            Exit For
                        End If
                    Next
                End If

            End If

            Dim adapterDscrpn As AdapterDescription

            adapterDscrpn = ladapter.Description

            Try
                m_VideoCardMemory = CInt(adapterDscrpn.DedicatedVideoMemory >> 10 >> 10)
            Catch ex As Exception

            End Try

            m_VideoCardDescription = adapterDscrpn.Description

            ladaptoroutput.Dispose()
            ladapter.Dispose()
            lfactory.Dispose()

            ' With the local flag at True, multiSamplingCount stays 4, so an adapter without
            ' 4-sample support at this format shows up as a device creation failure.
            Dim doMultiSampling As Boolean = True
            Dim FormatBufferDescription As SharpDX.DXGI.Format
            Dim multiSamplingCount As Integer
            Dim multiSamplingQuality As Integer

            ' The back buffer format differs from the R8G8B8A8_UNorm that the Initialize overloads
            ' use.
            FormatBufferDescription = SharpDX.DXGI.Format.B8G8R8A8_UNorm

            multiSamplingCount = 4
            multiSamplingQuality = 0

            If Not doMultiSampling Then
                multiSamplingCount = 1

            End If

            'Setup the swapchain with all the description
            Dim swapChainDescription As New SwapChainDescription()

            With swapChainDescription
                .BufferCount = 1
                .ModeDescription = _
                    New ModeDescription(configuration.Width, _
                                        configuration.Height, _
                                        rational, _
                                        FormatBufferDescription)
                .Usage = SharpDX.DXGI.Usage.RenderTargetOutput
                .OutputHandle = windowHandle
                .SampleDescription = New SharpDX.DXGI.SampleDescription(multiSamplingCount, multiSamplingQuality)
                .IsWindowed = Not SystemConfiguration.FullScreen
                .Flags = SharpDX.DXGI.SwapChainFlags.None
                .SwapEffect = SwapEffect.Discard
            End With

            ' Declared without a value; CreateWithSwapChain fills both through its ByRef outputs.
            Dim lDevice As SharpDX.Direct3D11.Device
            Dim lSwapChain As SharpDX.DXGI.SwapChain

            Try
                SharpDX.Direct3D11.Device.CreateWithSwapChain( _
                                                            DriverType.Hardware, _
                                                            SharpDX.Direct3D11.DeviceCreationFlags.None, _
                                                            swapChainDescription, _
                                                            lDevice, _
                                                            lSwapChain)

            Catch ex As Exception
                ' The reference driver runs in software and is much slower; an exception from this
                ' second attempt is not caught here and reaches the outer Catch.
                SharpDX.Direct3D11.Device.CreateWithSwapChain( _
                                                            DriverType.Reference, _
                                                            SharpDX.Direct3D11.DeviceCreationFlags.None, _
                                                            swapChainDescription, _
                                                            lDevice, _
                                                            lSwapChain)
            End Try

            ' From here on, the properties hold live objects even if a later step throws, so a
            ' False result can still leave objects that Shutdown must release.
            Me.Device = lDevice
            Me.SwapChain = lSwapChain
            Me.DeviceContext = lDevice.ImmediateContext

            '============================
            'The the texture 2d description and set it.

            Using backBuffer = SharpDX.Direct3D11.Resource.FromSwapChain(Of Texture2D)(Me.SwapChain, 0)
                ' The view takes its own reference to the back buffer, so the wrapper released by
                ' Using does not invalidate it.
                Me.RenderTargetView = New SharpDX.Direct3D11.RenderTargetView(lDevice, backBuffer)
            End Using
            Dim depthBufferDesc As Texture2DDescription = New Texture2DDescription
            With depthBufferDesc
                .Width = configuration.Width
                .Height = configuration.Height
                .MipLevels = 1
                .ArraySize = 1
                .Format = SharpDX.DXGI.Format.D24_UNorm_S8_UInt
                .SampleDescription = New SharpDX.DXGI.SampleDescription(multiSamplingCount, multiSamplingQuality)
                .Usage = SharpDX.Direct3D11.ResourceUsage.Default
                .BindFlags = SharpDX.Direct3D11.BindFlags.DepthStencil
                .CpuAccessFlags = SharpDX.Direct3D11.CpuAccessFlags.None
                .OptionFlags = SharpDX.Direct3D11.ResourceOptionFlags.None
            End With

            ' Shares the swap chain's 4-sample description, as required for binding it with the
            ' back buffer.
            Me.DepthStencilBuffer = _
            New SharpDX.Direct3D11.Texture2D(lDevice, depthBufferDesc)

            Dim stencilDesc As SharpDX.Direct3D11.DepthStencilStateDescription
            stencilDesc = New SharpDX.Direct3D11.DepthStencilStateDescription()
            ' The depth test keeps a fragment only when it is nearer than the stored depth, and
            ' every kept fragment writes its depth. The stencil test always passes, so stencil
            ' values change only where the depth test fails: front faces add one there and back
            ' faces subtract one, while passing fragments leave the stencil alone.
            With stencilDesc
                .IsDepthEnabled = True
                .DepthWriteMask = SharpDX.Direct3D11.DepthWriteMask.All
                .DepthComparison = SharpDX.Direct3D11.Comparison.Less
                .IsStencilEnabled = True
                .StencilReadMask = 255
                .StencilWriteMask = 255
                With .FrontFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Increment
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
                With .BackFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Decrement
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
            End With  'do depth stencil description setup

            Me.DepthStencilState = New SharpDX.Direct3D11.DepthStencilState(Me.Device, stencilDesc)

            ' Binds the new state with stencil reference 1; with Comparison.Always on both faces
            ' the reference value does not affect which fragments pass.
            Me.DeviceContext.OutputMerger.SetDepthStencilState(DepthStencilState, 1)

            Dim dDesc As SharpDX.Direct3D11.DepthStencilViewDescription
            dDesc = New SharpDX.Direct3D11.DepthStencilViewDescription()
            dDesc.Format = SharpDX.DXGI.Format.D24_UNorm_S8_UInt
            dDesc.Dimension = SharpDX.Direct3D11.DepthStencilViewDimension.Texture2D
            dDesc.Texture2D = New SharpDX.Direct3D11.DepthStencilViewDescription.Texture2DResource()
            dDesc.Texture2D.MipSlice = 0

            ' Made from the texture alone, so the view's format and dimension follow the texture's
            ' own description.
            Me.DepthStencilView = New SharpDX.Direct3D11.DepthStencilView(Me.Device, Me.DepthStencilBuffer)

            ' Binds the depth view and the back-buffer view as the single output pair;
            ' SetBackBufferRenderTarget repeats this call later.
            Me.DeviceContext.OutputMerger.SetTargets(Me.DepthStencilView, Me.RenderTargetView)
            '===============
            Dim rasterDesc As SharpDX.Direct3D11.RasterizerStateDescription
            ' With IsFrontCounterClockwise True and CullMode Back, triangles whose vertices appear
            ' counter-clockwise on screen are drawn, and clockwise ones are discarded.
            rasterDesc = New SharpDX.Direct3D11.RasterizerStateDescription()
            rasterDesc.IsAntialiasedLineEnabled = True
            rasterDesc.CullMode = SharpDX.Direct3D11.CullMode.Back
            rasterDesc.DepthBias = 0  'try 10000000 as require.
            rasterDesc.DepthBiasClamp = 0.0F
            rasterDesc.IsDepthClipEnabled = True
            rasterDesc.FillMode = SharpDX.Direct3D11.FillMode.Solid
            rasterDesc.IsFrontCounterClockwise = True
            rasterDesc.IsMultisampleEnabled = True
            rasterDesc.IsScissorEnabled = False

            rasterDesc.SlopeScaledDepthBias = 0.0F

            ' The new state is stored before it is bound, so TurnOnDepthBias and TurnOffDepthBias
            ' can dispose it when they replace it.
            Me.RasterState = New SharpDX.Direct3D11.RasterizerState(Me.Device, rasterDesc)
            Me.DeviceContext.Rasterizer.State = Me.RasterState

            ' The viewport covers the whole configured size with a depth range of 0 to 1, the
            ' range that BeginScene's clear value of 1.0 sits at the far end of.
            DeviceContext.Rasterizer.SetViewport(0.0F, 0.0F, CSng(configuration.Width), CSng(configuration.Height), 0.0F, 1.0F)

            Dim fieldOfView As Single
            Dim screenAspect As Single

            ' Vertical field of view in radians, passed to PerspectiveFovRH.
            fieldOfView = 0.785401976F
            ' Divides two Singles: 800 by 600 gives 1.3333. A height of 0 gives infinity or NaN
            ' rather than an exception.
            screenAspect = CSng(configuration.Width) / CSng(configuration.Height)
            ' PerspectiveFovRH maps view-space depths between ScreenNear and ScreenDepth onto 0 to
            ' 1, looking down negative Z.
            ProjectionMatrix = Matrix.PerspectiveFovRH(fieldOfView, screenAspect, configuration.ScreenNear, configuration.ScreenDepth)

            WorldMatrix = Matrix.Identity
            ' The orthographic near plane is fixed at 1 here, while the Initialize overloads use
            ' configuration.ScreenNear.
            OrthoMatrix = SharpDX.Matrix.OrthoRH(CSng(configuration.Width), CSng(configuration.Height), 1, configuration.ScreenDepth)

            'create second DepthStencilState for 2D rendering
            Dim stencilDesc1 As SharpDX.Direct3D11.DepthStencilStateDescription
            stencilDesc1 = New SharpDX.Direct3D11.DepthStencilStateDescription()
            ' Same stencil setup as the 3D state but with depth testing off, so quads drawn while
            ' it is bound are never hidden by depth already in the buffer.
            With stencilDesc1
                .IsDepthEnabled = False
                .DepthWriteMask = SharpDX.Direct3D11.DepthWriteMask.All
                .IsStencilEnabled = True
                .StencilReadMask = 255
                .StencilWriteMask = 255
                With .FrontFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Increment
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
                With .BackFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Decrement
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
            End With  'do depth stencil description setup
            ' Created but not bound; TurnZBufferOff is what puts it on the context.
            depthDisabledStencilState = New SharpDX.Direct3D11.DepthStencilState(Me.Device, stencilDesc1)


            'Setup the blend state
            Dim blendStateDescription As SharpDX.Direct3D11.BlendStateDescription
            blendStateDescription = New SharpDX.Direct3D11.BlendStateDescription()

            ' The colour result is source times source alpha plus destination times one minus
            ' source alpha, and the alpha result is the source alpha alone. For a source red of
            ' 1.0 with alpha 0.25 over a destination red of 0.8, red becomes 1.0 x 0.25 + 0.8 x
            ' 0.75 = 0.85.
            With blendStateDescription
                'Create an alpha enable blend state description
                blendStateDescription.RenderTarget(0).IsBlendEnabled = True
                blendStateDescription.RenderTarget(0).SourceBlend = SharpDX.Direct3D11.BlendOption.SourceAlpha
                blendStateDescription.RenderTarget(0).DestinationBlend = SharpDX.Direct3D11.BlendOption.InverseSourceAlpha
                blendStateDescription.RenderTarget(0).BlendOperation = SharpDX.Direct3D11.BlendOperation.Add
                blendStateDescription.RenderTarget(0).SourceAlphaBlend = SharpDX.Direct3D11.BlendOption.One
                blendStateDescription.RenderTarget(0).DestinationAlphaBlend = SharpDX.Direct3D11.BlendOption.Zero
                blendStateDescription.RenderTarget(0).AlphaBlendOperation = SharpDX.Direct3D11.BlendOperation.Add
                blendStateDescription.RenderTarget(0).RenderTargetWriteMask = SharpDX.Direct3D11.ColorWriteMaskFlags.All
                ' Alpha-to-coverage also lets each pixel's alpha decide how many of its
                ' multisamples are written, which only has an effect on a multisampled target such
                ' as this 4-sample one.
                blendStateDescription.AlphaToCoverageEnable = True
                blendStateDescription.IndependentBlendEnable = True
            End With

            ' The description is copied into the new state object, so the change below does not
            ' affect this state.
            alphaEnableBlendingState = New SharpDX.Direct3D11.BlendState(Me.Device, blendStateDescription)

            'Create a blend state with blending disabled
            blendStateDescription.RenderTarget(0).IsBlendEnabled = False
            ' Same description with blending cleared on target 0, so fragments overwrite the
            ' target but keep the same write mask.
            alphaDisableBlendingState = New SharpDX.Direct3D11.BlendState(Me.Device, blendStateDescription)


            Return True
        Catch ex As Exception
            ' The full message, source and stack trace are appended without clearing earlier
            ' entries in inString.
            AddOutput(ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace, inString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Two-phase initializer that always tries multisampling. Trial devices probe 8 and then 4
    ''' samples with R8G8B8A8_UNorm, and the first success fixes the format, sample count and
    ''' refresh rate for the real device. If both trials return False, inString is replaced by a
    ''' copy of the trial messages, so earlier contents of the caller's array are lost. After that,
    ''' hardware creation must succeed, because this method has no reference-driver fallback.
    ''' </summary>
    Public Function Initialize(ByVal configuration As ZENLELIX.ZenvoTia.DX11.System.SystemConfiguration, _
                                   ByVal windowHandle As IntPtr, _
                                   ByRef inString() As String) As Boolean

        Try

            '--- Initialize Various Uses
            Dim localError() As String
            ' localError gathers trial messages apart from inString. Being one slot long, its
            ' first message lands at index 1 through AddOutput.
            ReDim localError(0)
            Dim lretC As Boolean = False
            Dim lmultiSamplingCount As Integer
            Dim lmultiSamplingQuality As Integer
            Dim lFormatBufferDescription As SharpDX.DXGI.Format
            Dim lrational As SharpDX.DXGI.Rational

            ' Must be set before the trials, because InitializeForDXGIFormat reads it to decide
            ' whether to fill lrational.
            VerticalSyncEnabled = SystemConfiguration.VerticalSyncEnabled
            '--- First try multi sampling 8 count ------------------
            If Not lretC Then
                ' Quality 0 is the one level that every supported sample count offers, so each
                ' trial varies only the count.
                lmultiSamplingCount = 8
                lmultiSamplingQuality = 0
                lFormatBufferDescription = SharpDX.DXGI.Format.R8G8B8A8_UNorm
                ' lrational is ByRef, so the refresh rate found by the successful trial is the
                ' value the real swap chain below is built with.
                lretC = InitializeForDXGIFormat(lFormatBufferDescription, _
                                               lrational, _
                                               configuration, _
                                               windowHandle, _
                                               localError, _
                                               lmultiSamplingCount, _
                                               lmultiSamplingQuality)

            End If
            '--- Second Try Multi sampling 4 count
            If Not lretC Then
                ' Runs only when the 8-sample trial returned False. A trial that throws skips this
                ' step and goes straight to the outer Catch.
                lmultiSamplingCount = 4
                lmultiSamplingQuality = 0

                lFormatBufferDescription = SharpDX.DXGI.Format.R8G8B8A8_UNorm

                lretC = InitializeForDXGIFormat(lFormatBufferDescription, _
                                                lrational, _
                                                configuration, _
                                                windowHandle, _
                                                localError, _
                                                lmultiSamplingCount, _
                                                lmultiSamplingQuality)


            End If
            'If that fails then check if it worked
            If Not lretC Then
                ' The clone gives the caller its own array, holding index 0 as Nothing followed by
                ' each trial's messages.
                inString = CType(localError.Clone(), String())

                Return False
            End If

            ' Recorded for TurnOnDepthBias; this overload reaches this line only after a
            ' multisampled trial succeeded.
            DoMultiSampling = True


            'Setup the swapchain with all the description
            Dim swapChainDescription As SharpDX.DXGI.SwapChainDescription
            swapChainDescription = New SharpDX.DXGI.SwapChainDescription()

            ' Built from the same values that the successful trial used, so this creation repeats
            ' a combination already shown to work.
            With swapChainDescription
                .BufferCount = 1
                .ModeDescription = _
                    New ModeDescription(configuration.Width, _
                                        configuration.Height, _
                                        lrational, _
                                        lFormatBufferDescription)
                .Usage = SharpDX.DXGI.Usage.RenderTargetOutput
                .OutputHandle = windowHandle
                .SampleDescription = New SharpDX.DXGI.SampleDescription(lmultiSamplingCount, lmultiSamplingQuality)
                .IsWindowed = Not SystemConfiguration.FullScreen
                .Flags = SharpDX.DXGI.SwapChainFlags.None
                .SwapEffect = SwapEffect.Discard
            End With

            Dim lDevice As SharpDX.Direct3D11.Device
            Dim lSwapChain As SharpDX.DXGI.SwapChain

            Try
                ' Hardware driver only; the trial has already created a device with this exact
                ' description.
                SharpDX.Direct3D11.Device.CreateWithSwapChain( _
                                                            DriverType.Hardware, _
                                                            SharpDX.Direct3D11.DeviceCreationFlags.None, _
                                                            swapChainDescription, _
                                                            lDevice, _
                                                            lSwapChain)


            Catch ex As Exception
                ' The message goes to inString, so a caller sees why it got False.
                AddOutput(ex.Message, inString)
                Return False
            End Try

            ' From here on, the properties hold live objects. A later exception is caught by the
            ' outer Catch, which returns False with them still set, for Shutdown to release.
            Me.Device = lDevice
            Me.SwapChain = lSwapChain
            Me.DeviceContext = lDevice.ImmediateContext

            '- Setup the render target  view-----------------------------
            'attach to the backbuffer
            Using backBuffer = SharpDX.Direct3D11.Resource.FromSwapChain(Of Texture2D)(Me.SwapChain, 0)
                ' Replaces the released view that the trial left in this property.
                Me.RenderTargetView = New SharpDX.Direct3D11.RenderTargetView(lDevice, backBuffer)
            End Using

            '- Setup the depth buffer------------------------------------
            Dim depthBufferDesc As Texture2DDescription = New Texture2DDescription
            With depthBufferDesc
                .Width = configuration.Width
                .Height = configuration.Height
                .MipLevels = 1
                .ArraySize = 1
                .Format = SharpDX.DXGI.Format.D24_UNorm_S8_UInt
                .SampleDescription = New SharpDX.DXGI.SampleDescription(lmultiSamplingCount, lmultiSamplingQuality)
                .Usage = SharpDX.Direct3D11.ResourceUsage.Default
                .BindFlags = SharpDX.Direct3D11.BindFlags.DepthStencil
                .CpuAccessFlags = SharpDX.Direct3D11.CpuAccessFlags.None
                .OptionFlags = SharpDX.Direct3D11.ResourceOptionFlags.None
            End With

            '--setup depth buffer render target
            Me.DepthStencilBuffer = _
            New SharpDX.Direct3D11.Texture2D(lDevice, depthBufferDesc)

            '-- setup the depth stencil state for 3D rendering
            Dim stencilDesc As SharpDX.Direct3D11.DepthStencilStateDescription
            stencilDesc = New SharpDX.Direct3D11.DepthStencilStateDescription()
            With stencilDesc
                .IsDepthEnabled = True
                .DepthWriteMask = SharpDX.Direct3D11.DepthWriteMask.All
                .DepthComparison = SharpDX.Direct3D11.Comparison.Less
                .IsStencilEnabled = True
                .StencilReadMask = 255
                .StencilWriteMask = 255
                With .FrontFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Increment
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
                With .BackFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Decrement
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
            End With
            ' Depth test Less with full depth writes; on depth failure, front faces increment the
            ' stencil and back faces decrement it, as in the other initializers.
            Me.DepthStencilState = New SharpDX.Direct3D11.DepthStencilState(Me.Device, stencilDesc)
            ' Bound immediately with reference 1, so drawing starts with depth testing on before
            ' any TurnZBuffer call.
            Me.DeviceContext.OutputMerger.SetDepthStencilState(DepthStencilState, 1)

            '-- setup the depth stencil view
            Dim dDesc As SharpDX.Direct3D11.DepthStencilViewDescription
            dDesc = New SharpDX.Direct3D11.DepthStencilViewDescription()
            dDesc.Format = SharpDX.DXGI.Format.D24_UNorm_S8_UInt
            dDesc.Dimension = SharpDX.Direct3D11.DepthStencilViewDimension.Texture2D
            dDesc.Texture2D = New SharpDX.Direct3D11.DepthStencilViewDescription.Texture2DResource()
            dDesc.Texture2D.MipSlice = 0

            ' The view is made from the texture alone, taking the texture's format and single mip
            ' level.
            Me.DepthStencilView = New SharpDX.Direct3D11.DepthStencilView(Me.Device, Me.DepthStencilBuffer)

            ' Viewport, raster state and matrices are set after this binding, but none of them
            ' depends on it; this call only fixes where output goes.
            Me.DeviceContext.OutputMerger.SetTargets(Me.DepthStencilView, Me.RenderTargetView)
            '-----------------
            'Setup the rasterize to use the whole client area
            Dim rasterDesc As SharpDX.Direct3D11.RasterizerStateDescription
            rasterDesc = New SharpDX.Direct3D11.RasterizerStateDescription()
            rasterDesc.IsAntialiasedLineEnabled = True
            rasterDesc.CullMode = SharpDX.Direct3D11.CullMode.Back
            rasterDesc.DepthBias = 0
            rasterDesc.DepthBiasClamp = 0.0F
            rasterDesc.IsDepthClipEnabled = True
            rasterDesc.FillMode = SharpDX.Direct3D11.FillMode.Solid
            rasterDesc.IsFrontCounterClockwise = True
            rasterDesc.IsMultisampleEnabled = True
            rasterDesc.IsScissorEnabled = False
            rasterDesc.SlopeScaledDepthBias = 0.0F

            ' Antialiased lines are on and multisampling is enabled in the rasterizer, matching
            ' the multisampled target this overload always creates.
            Me.RasterState = New SharpDX.Direct3D11.RasterizerState(Me.Device, rasterDesc)
            Me.DeviceContext.Rasterizer.State = Me.RasterState

            'set the viewport
            DeviceContext.Rasterizer.SetViewport(0.0F, 0.0F, CSng(configuration.Width), CSng(configuration.Height), 0.0F, 1.0F)
            '-----
            'create the projectionmatrix
            ProjectionMatrix = Matrix.PerspectiveFovRH(MathUtil.PiOverFour, CSng(configuration.Width / configuration.Height), configuration.ScreenNear, configuration.ScreenDepth)

            '-- set it to the 4X4 identity matrix
            WorldMatrix = Matrix.Identity  'This is not a geometric world but a single object

            '-- create the othogonal matric for 2D rendering
            OrthoMatrix = SharpDX.Matrix.OrthoRH(CSng(configuration.Width), CSng(configuration.Height), configuration.ScreenNear, configuration.ScreenDepth)

            'create second DepthStencilState for 2D rendering
            Dim stencilDesc1 As SharpDX.Direct3D11.DepthStencilStateDescription
            stencilDesc1 = New SharpDX.Direct3D11.DepthStencilStateDescription()
            With stencilDesc1
                .IsDepthEnabled = False
                .DepthWriteMask = SharpDX.Direct3D11.DepthWriteMask.All
                .IsStencilEnabled = True
                .StencilReadMask = 255
                .StencilWriteMask = 255
                With .FrontFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Increment
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
                With .BackFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Decrement
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
            End With  'do depth stencil description setup
            ' Stored for TurnZBufferOff; it is not bound here, so 3D depth testing stays in effect
            ' after initialization.
            depthDisabledStencilState = New SharpDX.Direct3D11.DepthStencilState(Me.Device, stencilDesc1)


            'Setup the blend state
            Dim blendStateDescription As SharpDX.Direct3D11.BlendStateDescription
            blendStateDescription = New SharpDX.Direct3D11.BlendStateDescription()

            'Create an alpha enable blend state description.
            With blendStateDescription
                .RenderTarget(0).IsBlendEnabled = True
                .RenderTarget(0).AlphaBlendOperation = SharpDX.Direct3D11.BlendOperation.Add
                .RenderTarget(0).BlendOperation = SharpDX.Direct3D11.BlendOperation.Add
                .RenderTarget(0).DestinationAlphaBlend = SharpDX.Direct3D11.BlendOption.Zero
                .RenderTarget(0).SourceAlphaBlend = SharpDX.Direct3D11.BlendOption.One
                .RenderTarget(0).SourceBlend = SharpDX.Direct3D11.BlendOption.SourceAlpha
                .RenderTarget(0).DestinationBlend = SharpDX.Direct3D11.BlendOption.InverseSourceAlpha
                .RenderTarget(0).RenderTargetWriteMask = SharpDX.Direct3D11.ColorWriteMaskFlags.All
                ' Alpha-to-coverage is off here. With IndependentBlendEnable False, Direct3D
                ' applies RenderTarget(0)'s settings to every bound target, so only slot 0 needs
                ' filling.
                .AlphaToCoverageEnable = False
                .IndependentBlendEnable = False

            End With

            ' The state copies the description at creation, which lets the same description be
            ' changed and reused for the disabled state below.
            alphaEnableBlendingState = New SharpDX.Direct3D11.BlendState(Me.Device, blendStateDescription)

            'Create a blend state with blending disabled
            blendStateDescription.RenderTarget(0).IsBlendEnabled = False
            ' Differs from the enabled state only in IsBlendEnabled, so TurnOnAlphaBlending and
            ' TurnOffAlphaBlending toggle blending and nothing else.
            alphaDisableBlendingState = New SharpDX.Direct3D11.BlendState(Me.Device, blendStateDescription)


            Return True
        Catch ex As Exception
            ' Reached by any exception after the trials, including failures while creating views
            ' or states on the real device.
            AddOutput(ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace, inString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same two-phase path as the other Initialize, except that the DoMultiSampling argument
    ''' chooses between the 8-then-4 trials and a single 1-sample trial. Inside this method the
    ''' parameter hides the property of the same name, which is why the property is written through
    ''' Me.
    ''' </summary>
    Public Function Initialize(ByVal configuration As ZENLELIX.ZenvoTia.DX11.System.SystemConfiguration, _
                                   ByVal windowHandle As IntPtr, _
                                   ByRef inString() As String, _
                                   ByVal DoMultiSampling As Boolean) As Boolean

        Try

            '--- Initialize Various Uses
            Dim localError() As String
            ReDim localError(0)
            Dim lretC As Boolean = False
            Dim lmultiSamplingCount As Integer
            Dim lmultiSamplingQuality As Integer
            Dim lFormatBufferDescription As SharpDX.DXGI.Format
            Dim lrational As SharpDX.DXGI.Rational

            VerticalSyncEnabled = SystemConfiguration.VerticalSyncEnabled
            ' The parameter, not the property, selects the path; the property is written
            ' afterwards to record the choice.
            If DoMultiSampling Then
                '--- First try multi sampling 8 count ------------------
                If Not lretC Then
                    lmultiSamplingCount = 8
                    lmultiSamplingQuality = 0
                    lFormatBufferDescription = SharpDX.DXGI.Format.R8G8B8A8_UNorm
                    lretC = InitializeForDXGIFormat(lFormatBufferDescription, _
                                                   lrational, _
                                                   configuration, _
                                                   windowHandle, _
                                                   localError, _
                                                   lmultiSamplingCount, _
                                                   lmultiSamplingQuality)

                End If
                '--- Second Try Multi sampling 4 count
                If Not lretC Then
                    lmultiSamplingCount = 4
                    lmultiSamplingQuality = 0

                    lFormatBufferDescription = SharpDX.DXGI.Format.R8G8B8A8_UNorm

                    lretC = InitializeForDXGIFormat(lFormatBufferDescription, _
                                                    lrational, _
                                                    configuration, _
                                                    windowHandle, _
                                                    localError, _
                                                    lmultiSamplingCount, _
                                                    lmultiSamplingQuality)


                End If
                ' Me. is needed because the bare name means the parameter here.
                Me.DoMultiSampling = True
            Else
                '--- try NO multi sampling  1 count ------------------
                If Not lretC Then
                    ' A count of 1 at quality 0 means no multisampling. If this single trial
                    ' fails, there is no other count to fall back on.
                    lmultiSamplingCount = 1
                    lmultiSamplingQuality = 0
                    lFormatBufferDescription = SharpDX.DXGI.Format.R8G8B8A8_UNorm
                    lretC = InitializeForDXGIFormat(lFormatBufferDescription, _
                                                   lrational, _
                                                   configuration, _
                                                   windowHandle, _
                                                   localError, _
                                                   lmultiSamplingCount, _
                                                   lmultiSamplingQuality)

                End If
                ' Stored so that TurnOnDepthBias later builds its rasterizer state without
                ' antialiased lines, matching this path.
                Me.DoMultiSampling = False
            End If

            'If that fails then check if it worked
            If Not lretC Then
                ' Replaces the caller's array with a copy of the trial messages.
                inString = CType(localError.Clone(), String())

                Return False
            End If

            'Setup the swapchain with all the description
            Dim swapChainDescription As SharpDX.DXGI.SwapChainDescription
            swapChainDescription = New SharpDX.DXGI.SwapChainDescription()

            With swapChainDescription
                .BufferCount = 1
                .ModeDescription = _
                    New ModeDescription(configuration.Width, _
                                        configuration.Height, _
                                        lrational, _
                                        lFormatBufferDescription)
                .Usage = SharpDX.DXGI.Usage.RenderTargetOutput
                .OutputHandle = windowHandle
                .SampleDescription = New SharpDX.DXGI.SampleDescription(lmultiSamplingCount, lmultiSamplingQuality)
                .IsWindowed = Not SystemConfiguration.FullScreen
                .Flags = SharpDX.DXGI.SwapChainFlags.None
                .SwapEffect = SwapEffect.Discard
            End With

            Dim lDevice As SharpDX.Direct3D11.Device
            Dim lSwapChain As SharpDX.DXGI.SwapChain

            Try
                SharpDX.Direct3D11.Device.CreateWithSwapChain( _
                                                            DriverType.Hardware, _
                                                            SharpDX.Direct3D11.DeviceCreationFlags.None, _
                                                            swapChainDescription, _
                                                            lDevice, _
                                                            lSwapChain)


            Catch ex As Exception
                ' The creation message is appended to inString itself, after any messages the
                ' caller already had there.
                AddOutput(ex.Message, inString)
                Return False
            End Try

            Me.Device = lDevice
            Me.SwapChain = lSwapChain
            Me.DeviceContext = lDevice.ImmediateContext

            '- Setup the render target  view-----------------------------
            'attach to the backbuffer
            Using backBuffer = SharpDX.Direct3D11.Resource.FromSwapChain(Of Texture2D)(Me.SwapChain, 0)
                Me.RenderTargetView = New SharpDX.Direct3D11.RenderTargetView(lDevice, backBuffer)
            End Using

            '- Setup the depth buffer------------------------------------
            Dim depthBufferDesc As Texture2DDescription = New Texture2DDescription
            With depthBufferDesc
                .Width = configuration.Width
                .Height = configuration.Height
                .MipLevels = 1
                .ArraySize = 1
                .Format = SharpDX.DXGI.Format.D24_UNorm_S8_UInt
                ' The sample count is 1 on the non-multisampled path, and the depth buffer follows
                ' it to stay compatible with the back buffer.
                .SampleDescription = New SharpDX.DXGI.SampleDescription(lmultiSamplingCount, lmultiSamplingQuality)
                .Usage = SharpDX.Direct3D11.ResourceUsage.Default
                .BindFlags = SharpDX.Direct3D11.BindFlags.DepthStencil
                .CpuAccessFlags = SharpDX.Direct3D11.CpuAccessFlags.None
                .OptionFlags = SharpDX.Direct3D11.ResourceOptionFlags.None
            End With

            '--setup depth buffer render target
            Me.DepthStencilBuffer = _
            New SharpDX.Direct3D11.Texture2D(lDevice, depthBufferDesc)

            '-- setup the depth stencil state for 3D rendering
            Dim stencilDesc As SharpDX.Direct3D11.DepthStencilStateDescription
            stencilDesc = New SharpDX.Direct3D11.DepthStencilStateDescription()
            With stencilDesc
                .IsDepthEnabled = True
                .DepthWriteMask = SharpDX.Direct3D11.DepthWriteMask.All
                .DepthComparison = SharpDX.Direct3D11.Comparison.Less
                .IsStencilEnabled = True
                .StencilReadMask = 255
                .StencilWriteMask = 255
                With .FrontFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Increment
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
                With .BackFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Decrement
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
            End With
            Me.DepthStencilState = New SharpDX.Direct3D11.DepthStencilState(Me.Device, stencilDesc)
            ' Depth testing is bound on right away, with stencil reference 1.
            Me.DeviceContext.OutputMerger.SetDepthStencilState(DepthStencilState, 1)

            '-- setup the depth stencil view
            Dim dDesc As SharpDX.Direct3D11.DepthStencilViewDescription
            dDesc = New SharpDX.Direct3D11.DepthStencilViewDescription()
            dDesc.Format = SharpDX.DXGI.Format.D24_UNorm_S8_UInt
            dDesc.Dimension = SharpDX.Direct3D11.DepthStencilViewDimension.Texture2D
            dDesc.Texture2D = New SharpDX.Direct3D11.DepthStencilViewDescription.Texture2DResource()
            dDesc.Texture2D.MipSlice = 0

            Me.DepthStencilView = New SharpDX.Direct3D11.DepthStencilView(Me.Device, Me.DepthStencilBuffer)

            ' Binds the back buffer and the depth view together. Their sample descriptions came
            ' from the same two locals, which keeps them compatible.
            Me.DeviceContext.OutputMerger.SetTargets(Me.DepthStencilView, Me.RenderTargetView)
            '-----------------
            'Setup the rasterize to use the whole client area
            Dim rasterDesc As SharpDX.Direct3D11.RasterizerStateDescription
            rasterDesc = New SharpDX.Direct3D11.RasterizerStateDescription()
            ' Antialiased lines follow the argument. TurnOnDepthBias makes the same choice from
            ' m_DoMultiSampling, so both raster states agree.
            If DoMultiSampling Then
                rasterDesc.IsAntialiasedLineEnabled = True
            Else
                rasterDesc.IsAntialiasedLineEnabled = False

            End If
            rasterDesc.CullMode = SharpDX.Direct3D11.CullMode.Back
            rasterDesc.DepthBias = 0
            rasterDesc.DepthBiasClamp = 0.0F
            rasterDesc.IsDepthClipEnabled = True
            rasterDesc.FillMode = SharpDX.Direct3D11.FillMode.Solid
            rasterDesc.IsFrontCounterClockwise = True
            rasterDesc.IsMultisampleEnabled = True
            rasterDesc.IsScissorEnabled = False
            rasterDesc.SlopeScaledDepthBias = 0.0F

            Me.RasterState = New SharpDX.Direct3D11.RasterizerState(Me.Device, rasterDesc)
            ' Stored before any TurnOnDepthBias call, which disposes this object when it builds a
            ' replacement.
            Me.DeviceContext.Rasterizer.State = Me.RasterState

            'set the viewport
            DeviceContext.Rasterizer.SetViewport(0.0F, 0.0F, CSng(configuration.Width), CSng(configuration.Height), 0.0F, 1.0F)
            '-----
            'create the projectionmatrix
            ProjectionMatrix = Matrix.PerspectiveFovRH(MathUtil.PiOverFour, CSng(configuration.Width / configuration.Height), configuration.ScreenNear, configuration.ScreenDepth)

            '-- set it to the 4X4 identity matrix
            WorldMatrix = Matrix.Identity  'This is not a geometric world but a single object

            '-- create the othogonal matric for 2D rendering
            OrthoMatrix = SharpDX.Matrix.OrthoRH(CSng(configuration.Width), CSng(configuration.Height), configuration.ScreenNear, configuration.ScreenDepth)

            'create second DepthStencilState for 2D rendering
            Dim stencilDesc1 As SharpDX.Direct3D11.DepthStencilStateDescription
            stencilDesc1 = New SharpDX.Direct3D11.DepthStencilStateDescription()
            With stencilDesc1
                .IsDepthEnabled = False
                .DepthWriteMask = SharpDX.Direct3D11.DepthWriteMask.All
                .IsStencilEnabled = True
                .StencilReadMask = 255
                .StencilWriteMask = 255
                With .FrontFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Increment
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
                With .BackFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Decrement
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
            End With  'do depth stencil description setup
            ' Stored for TurnZBufferOff and not bound here.
            depthDisabledStencilState = New SharpDX.Direct3D11.DepthStencilState(Me.Device, stencilDesc1)


            'Setup the blend state
            Dim blendStateDescription As SharpDX.Direct3D11.BlendStateDescription
            blendStateDescription = New SharpDX.Direct3D11.BlendStateDescription()

            'Create an alpha enable blend state description.
            With blendStateDescription
                .RenderTarget(0).IsBlendEnabled = True
                .RenderTarget(0).AlphaBlendOperation = SharpDX.Direct3D11.BlendOperation.Add
                .RenderTarget(0).BlendOperation = SharpDX.Direct3D11.BlendOperation.Add
                .RenderTarget(0).DestinationAlphaBlend = SharpDX.Direct3D11.BlendOption.Zero
                .RenderTarget(0).SourceAlphaBlend = SharpDX.Direct3D11.BlendOption.One
                .RenderTarget(0).SourceBlend = SharpDX.Direct3D11.BlendOption.SourceAlpha
                .RenderTarget(0).DestinationBlend = SharpDX.Direct3D11.BlendOption.InverseSourceAlpha
                .RenderTarget(0).RenderTargetWriteMask = SharpDX.Direct3D11.ColorWriteMaskFlags.All
                .AlphaToCoverageEnable = False
                .IndependentBlendEnable = False

            End With

            ' Alpha-to-coverage and independent blending are both off in this overload, as in the
            ' other Initialize.
            alphaEnableBlendingState = New SharpDX.Direct3D11.BlendState(Me.Device, blendStateDescription)

            'Create a blend state with blending disabled
            blendStateDescription.RenderTarget(0).IsBlendEnabled = False
            alphaDisableBlendingState = New SharpDX.Direct3D11.BlendState(Me.Device, blendStateDescription)


            ' True only after every view, state and matrix has been created and the output pair,
            ' depth state, raster state and viewport are bound.
            Return True
        Catch ex As Exception
            AddOutput(ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace, inString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same one-pass path as InitializeOld1: fixed B8G8R8A8_UNorm with 4 samples and a
    ''' reference-driver fallback. It differs only in the enabled blend state, which has
    ''' alpha-to-coverage off while IndependentBlendEnable stays on.
    ''' </summary>
    Public Function InitializeOld(ByVal configuration As ZENLELIX.ZenvoTia.DX11.System.SystemConfiguration, _
                                   ByVal windowHandle As IntPtr, _
                                   ByRef inString() As String) As Boolean


        Try
            Dim lfactory As SharpDX.DXGI.Factory
            Dim ladapter As SharpDX.DXGI.Adapter

            Dim ladaptoroutput As SharpDX.DXGI.Output
            Dim displayModeList() As ModeDescription

            ' Read before mode listing, because the refresh-rate loop depends on it.
            m_VerticalSyncEnabled = SystemConfiguration.VerticalSyncEnabled


            lfactory = New SharpDX.DXGI.Factory()

            ladapter = lfactory.GetAdapter(0)

            ladaptoroutput = ladapter.GetOutput(0)

            If Not GetDeviceModes(ladaptoroutput, displayModeList) Then
                'Missing some minimum modes for this output 
                AddOutput("Unable to create modes", inString)
                Return False
            End If

            Dim rational As SharpDX.DXGI.Rational
            rational = New SharpDX.DXGI.Rational(0, 1)
            If VerticalSyncEnabled Then
                If Not displayModeList Is Nothing Then
                    For Each mode1 In displayModeList
                        If mode1.Width = configuration.Width AndAlso mode1.Height = configuration.Height Then
                            rational = New SharpDX.DXGI.Rational(mode1.RefreshRate.Numerator, mode1.RefreshRate.Denominator)
                            Exit For
                        End If
                    Next
                End If

            End If

            Dim adapterDscrpn As AdapterDescription

            adapterDscrpn = ladapter.Description

            Try
                m_VideoCardMemory = CInt(adapterDscrpn.DedicatedVideoMemory >> 10 >> 10)
            Catch ex As Exception

            End Try

            m_VideoCardDescription = adapterDscrpn.Description

            ladaptoroutput.Dispose()
            ladapter.Dispose()
            lfactory.Dispose()

            Dim doMultiSampling As Boolean = True
            Dim FormatBufferDescription As SharpDX.DXGI.Format
            Dim multiSamplingCount As Integer
            Dim multiSamplingQuality As Integer


            FormatBufferDescription = SharpDX.DXGI.Format.B8G8R8A8_UNorm


            multiSamplingCount = 4
            multiSamplingQuality = 0

            If Not doMultiSampling Then
                multiSamplingCount = 1

            End If

            'Setup the swapchain with all the description
            Dim swapChainDescription As New SwapChainDescription()

            With swapChainDescription
                .BufferCount = 1
                .ModeDescription = _
                    New ModeDescription(configuration.Width, _
                                        configuration.Height, _
                                        rational, _
                                        FormatBufferDescription)
                .Usage = SharpDX.DXGI.Usage.RenderTargetOutput
                .OutputHandle = windowHandle
                .SampleDescription = New SharpDX.DXGI.SampleDescription(multiSamplingCount, multiSamplingQuality)
                .IsWindowed = Not SystemConfiguration.FullScreen
                .Flags = SharpDX.DXGI.SwapChainFlags.None
                .SwapEffect = SwapEffect.Discard
            End With

            Dim lDevice As SharpDX.Direct3D11.Device
            Dim lSwapChain As SharpDX.DXGI.SwapChain

            Try
                SharpDX.Direct3D11.Device.CreateWithSwapChain( _
                                                            DriverType.Hardware, _
                                                            SharpDX.Direct3D11.DeviceCreationFlags.None, _
                                                            swapChainDescription, _
                                                            lDevice, _
                                                            lSwapChain)

            Catch ex As Exception
                ' Software fallback; its exception reaches the outer Catch, which reports it
                ' through inString.
                SharpDX.Direct3D11.Device.CreateWithSwapChain( _
                                                            DriverType.Reference, _
                                                            SharpDX.Direct3D11.DeviceCreationFlags.None, _
                                                            swapChainDescription, _
                                                            lDevice, _
                                                            lSwapChain)
            End Try

            Me.Device = lDevice
            Me.SwapChain = lSwapChain
            ' The properties are live from here, so a later failure leaves objects for Shutdown to
            ' release.
            Me.DeviceContext = lDevice.ImmediateContext

            '============================
            'The the texture 2d description and set it.

            Using backBuffer = SharpDX.Direct3D11.Resource.FromSwapChain(Of Texture2D)(Me.SwapChain, 0)
                Me.RenderTargetView = New SharpDX.Direct3D11.RenderTargetView(lDevice, backBuffer)
            End Using
            Dim depthBufferDesc As Texture2DDescription = New Texture2DDescription
            With depthBufferDesc
                .Width = configuration.Width
                .Height = configuration.Height
                .MipLevels = 1
                .ArraySize = 1
                .Format = SharpDX.DXGI.Format.D24_UNorm_S8_UInt
                .SampleDescription = New SharpDX.DXGI.SampleDescription(multiSamplingCount, multiSamplingQuality)
                .Usage = SharpDX.Direct3D11.ResourceUsage.Default
                .BindFlags = SharpDX.Direct3D11.BindFlags.DepthStencil
                .CpuAccessFlags = SharpDX.Direct3D11.CpuAccessFlags.None
                .OptionFlags = SharpDX.Direct3D11.ResourceOptionFlags.None
            End With

            Me.DepthStencilBuffer = _
            New SharpDX.Direct3D11.Texture2D(lDevice, depthBufferDesc)

            Dim stencilDesc As SharpDX.Direct3D11.DepthStencilStateDescription
            stencilDesc = New SharpDX.Direct3D11.DepthStencilStateDescription()
            With stencilDesc
                .IsDepthEnabled = True
                .DepthWriteMask = SharpDX.Direct3D11.DepthWriteMask.All
                .DepthComparison = SharpDX.Direct3D11.Comparison.Less
                .IsStencilEnabled = True
                .StencilReadMask = 255
                .StencilWriteMask = 255
                With .FrontFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Increment
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
                With .BackFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Decrement
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
            End With  'do depth stencil description setup

            Me.DepthStencilState = New SharpDX.Direct3D11.DepthStencilState(Me.Device, stencilDesc)

            Me.DeviceContext.OutputMerger.SetDepthStencilState(DepthStencilState, 1)

            Dim dDesc As SharpDX.Direct3D11.DepthStencilViewDescription
            dDesc = New SharpDX.Direct3D11.DepthStencilViewDescription()
            dDesc.Format = SharpDX.DXGI.Format.D24_UNorm_S8_UInt
            dDesc.Dimension = SharpDX.Direct3D11.DepthStencilViewDimension.Texture2D
            dDesc.Texture2D = New SharpDX.Direct3D11.DepthStencilViewDescription.Texture2DResource()
            dDesc.Texture2D.MipSlice = 0

            Me.DepthStencilView = New SharpDX.Direct3D11.DepthStencilView(Me.Device, Me.DepthStencilBuffer)

            ' The depth view and the back-buffer view are bound as one pair; both are 4-sampled.
            Me.DeviceContext.OutputMerger.SetTargets(Me.DepthStencilView, Me.RenderTargetView)
            '===============
            Dim rasterDesc As SharpDX.Direct3D11.RasterizerStateDescription
            rasterDesc = New SharpDX.Direct3D11.RasterizerStateDescription()
            rasterDesc.IsAntialiasedLineEnabled = True
            rasterDesc.CullMode = SharpDX.Direct3D11.CullMode.Back
            rasterDesc.DepthBias = 0  'try 10000000 as require.
            rasterDesc.DepthBiasClamp = 0.0F
            rasterDesc.IsDepthClipEnabled = True
            rasterDesc.FillMode = SharpDX.Direct3D11.FillMode.Solid
            rasterDesc.IsFrontCounterClockwise = True
            rasterDesc.IsMultisampleEnabled = True
            rasterDesc.IsScissorEnabled = False

            rasterDesc.SlopeScaledDepthBias = 0.0F

            Me.RasterState = New SharpDX.Direct3D11.RasterizerState(Me.Device, rasterDesc)
            Me.DeviceContext.Rasterizer.State = Me.RasterState

            DeviceContext.Rasterizer.SetViewport(0.0F, 0.0F, CSng(configuration.Width), CSng(configuration.Height), 0.0F, 1.0F)

            Dim fieldOfView As Single
            Dim screenAspect As Single

            fieldOfView = 0.785401976F
            ' For 1024 by 768 this gives 1.3333; the division is done in Single.
            screenAspect = CSng(configuration.Width) / CSng(configuration.Height)
            ProjectionMatrix = Matrix.PerspectiveFovRH(fieldOfView, screenAspect, configuration.ScreenNear, configuration.ScreenDepth)

            WorldMatrix = Matrix.Identity
            ' The near plane is 1 here, while the Initialize overloads use
            ' configuration.ScreenNear.
            OrthoMatrix = SharpDX.Matrix.OrthoRH(CSng(configuration.Width), CSng(configuration.Height), 1, configuration.ScreenDepth)

            'create second DepthStencilState for 2D rendering
            Dim stencilDesc1 As SharpDX.Direct3D11.DepthStencilStateDescription
            stencilDesc1 = New SharpDX.Direct3D11.DepthStencilStateDescription()
            With stencilDesc1
                .IsDepthEnabled = False
                .DepthWriteMask = SharpDX.Direct3D11.DepthWriteMask.All
                .IsStencilEnabled = True
                .StencilReadMask = 255
                .StencilWriteMask = 255
                With .FrontFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Increment
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
                With .BackFace
                    .FailOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .DepthFailOperation = SharpDX.Direct3D11.StencilOperation.Decrement
                    .PassOperation = SharpDX.Direct3D11.StencilOperation.Keep
                    .Comparison = SharpDX.Direct3D11.Comparison.Always
                End With
            End With  'do depth stencil description setup
            depthDisabledStencilState = New SharpDX.Direct3D11.DepthStencilState(Me.Device, stencilDesc1)


            'Setup the blend state
            Dim blendStateDescription As SharpDX.Direct3D11.BlendStateDescription
            blendStateDescription = New SharpDX.Direct3D11.BlendStateDescription()

            With blendStateDescription
                'Create an alpha enable blend state description
                blendStateDescription.RenderTarget(0).IsBlendEnabled = True
                blendStateDescription.RenderTarget(0).SourceBlend = SharpDX.Direct3D11.BlendOption.SourceAlpha
                blendStateDescription.RenderTarget(0).DestinationBlend = SharpDX.Direct3D11.BlendOption.InverseSourceAlpha
                blendStateDescription.RenderTarget(0).BlendOperation = SharpDX.Direct3D11.BlendOperation.Add
                blendStateDescription.RenderTarget(0).SourceAlphaBlend = SharpDX.Direct3D11.BlendOption.One
                blendStateDescription.RenderTarget(0).DestinationAlphaBlend = SharpDX.Direct3D11.BlendOption.Zero
                blendStateDescription.RenderTarget(0).AlphaBlendOperation = SharpDX.Direct3D11.BlendOperation.Add
                blendStateDescription.RenderTarget(0).RenderTargetWriteMask = SharpDX.Direct3D11.ColorWriteMaskFlags.All
                blendStateDescription.AlphaToCoverageEnable = False
                ' With IndependentBlendEnable True, each render target slot uses its own entry, so
                ' slots other than 0 keep the description's default values.
                blendStateDescription.IndependentBlendEnable = True
            End With

            alphaEnableBlendingState = New SharpDX.Direct3D11.BlendState(Me.Device, blendStateDescription)

            'Create a blend state with blending disabled
            blendStateDescription.RenderTarget(0).IsBlendEnabled = False
            alphaDisableBlendingState = New SharpDX.Direct3D11.BlendState(Me.Device, blendStateDescription)


            Return True
        Catch ex As Exception
            AddOutput(ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace, inString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Releases the states and views first, then the device, then the swap chain, and sets each
    ''' property to Nothing so that a second call skips what is already gone. Dispose also checks
    ''' these fields for Nothing, so after Shutdown it passes over the objects released here.
    ''' </summary>
    Public Sub Shutdown()
        If Not SwapChain Is Nothing Then
            ' Leaves full-screen mode first, because DXGI expects a swap chain to be windowed when
            ' it is released.
            SwapChain.SetFullscreenState(False, Nothing)
        End If
        If Not depthDisabledStencilState Is Nothing Then
            depthDisabledStencilState.Dispose()
            depthDisabledStencilState = Nothing
        End If

        '------------
        If Not alphaEnableBlendingState Is Nothing Then
            alphaEnableBlendingState.Dispose()
            alphaEnableBlendingState = Nothing
        End If
        If Not alphaDisableBlendingState Is Nothing Then
            alphaDisableBlendingState.Dispose()
            alphaDisableBlendingState = Nothing
        End If

        If Not RasterState Is Nothing Then
            RasterState.Dispose()
            RasterState = Nothing
        End If

        If Not DepthStencilView Is Nothing Then
            DepthStencilView.Dispose()
            DepthStencilView = Nothing
        End If

        If Not DepthStencilState Is Nothing Then
            DepthStencilState.Dispose()
            DepthStencilState = Nothing
        End If
        If Not DepthStencilBuffer Is Nothing Then
            DepthStencilBuffer.Dispose()
            DepthStencilBuffer = Nothing
        End If

        If Not RenderTargetView Is Nothing Then
            RenderTargetView.Dispose()
            RenderTargetView = Nothing
        End If

        ' The device is released only after every view, buffer and state created from it.
        If Not Device Is Nothing Then
            Device.Dispose()
            Device = Nothing
        End If

        If Not SwapChain Is Nothing Then
            SwapChain.Dispose()
            SwapChain = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Packs four channel values, normally each from 0 to 1, into a Color4 and delegates to the
    ''' other overload.
    ''' </summary>
    Public Sub BeginScene(ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
        BeginScene(New SharpDX.Color4(red, green, blue, alpha))
    End Sub
    Public Sub BeginScene(ByVal color As SharpDX.Color4)
        ' Clears only depth, to 1.0, the far end of the viewport's range, so with the Less
        ' comparison any fragment nearer than the far plane passes on its first draw. The stencil
        ' part is not cleared and keeps the values written in earlier frames.
        DeviceContext.ClearDepthStencilView(Me.DepthStencilView, SharpDX.Direct3D11.DepthStencilClearFlags.Depth, 1.0F, 0)
        'clear the back buffer to the color you want
        DeviceContext.ClearRenderTargetView(Me.RenderTargetView, color)
    End Sub
    ''' <summary>
    ''' Sync interval 1 waits for the next vertical blank, capping presents at the display rate; 0
    ''' presents at once. The choice follows the flag set during initialization.
    ''' </summary>
    Public Sub EndScene()
        If VerticalSyncEnabled Then
            SwapChain.Present(1, SharpDX.DXGI.PresentFlags.None)
        Else
            SwapChain.Present(0, SharpDX.DXGI.PresentFlags.None)
        End If
    End Sub
    ''' <summary>
    ''' Replaces the perspective projection. WorldMatrix and OrthoMatrix have no public setter to
    ''' match.
    ''' </summary>
    Public Sub SetProjectMatrix(ByVal inmatrix As Matrix)
        ProjectionMatrix = inmatrix
    End Sub
    ''' <summary>
    ''' Binds the back buffer and depth view again, for example after other code has bound a
    ''' different target on DeviceContext.
    ''' </summary>
    Public Sub SetBackBufferRenderTarget()
        DeviceContext.OutputMerger.SetTargets(Me.DepthStencilView, Me.RenderTargetView)
    End Sub
    ''' <summary>
    ''' Swaps only the depth-stencil state object. DeviceContext is Nothing until an initializer
    ''' succeeds, so calling this earlier throws.
    ''' </summary>
    Public Sub TurnZBufferOn()
        DeviceContext.OutputMerger.DepthStencilState = Me.DepthStencilState
    End Sub
    ''' <summary>
    ''' Binds the state with depth testing off, so later draws ignore and do not update stored depth
    ''' until TurnZBufferOn.
    ''' </summary>
    Public Sub TurnZBufferOff()
        DeviceContext.OutputMerger.DepthStencilState = Me.depthDisabledStencilState
    End Sub
    ''' <summary>
    ''' The zero blend factor only matters for BlendFactor options, which neither blend state uses.
    ''' </summary>
    Public Sub TurnOnAlphaBlending()
        'Creates a blend factor
        Dim blendFactor = New SharpDX.Color4(0.0F, 0.0F, 0.0F, 0.0F)
        Dim sampleMask As Integer
        ' In Visual Basic, &HFFFFFFFF is the Integer -1, with all 32 bits set. As a sample mask it
        ' lets every sample of a pixel be written: with 8 samples, the low 8 bits are all 1.
        sampleMask = &HFFFFFFFF
        'turn on alpha blending.
        DeviceContext.OutputMerger.SetBlendState(Me.alphaEnableBlendingState, blendFactor, sampleMask)
    End Sub
    ''' <summary>
    ''' Rebuilds the rasterizer state with the given constant DepthBias, keeping the other fields as
    ''' the Initialize overloads set them, then disposes the old state and binds the new one. For a
    ''' 24-bit unorm depth buffer, one unit of bias is 1/16777216 of the depth range, so a bias of
    ''' 100 moves depth by about 0.000006. A DepthBiasClamp of 0 means the bias is not clamped.
    ''' </summary>
    Public Sub TurnOnDepthBias(ByVal inValue As Integer)
        Dim rasterDesc As SharpDX.Direct3D11.RasterizerStateDescription
        rasterDesc = New SharpDX.Direct3D11.RasterizerStateDescription()
        If m_DoMultiSampling Then
            rasterDesc.IsAntialiasedLineEnabled = True
        Else
            rasterDesc.IsAntialiasedLineEnabled = False

        End If
        rasterDesc.CullMode = SharpDX.Direct3D11.CullMode.Back
        rasterDesc.DepthBias = inValue 'try 10000000 as require.
        rasterDesc.DepthBiasClamp = 0.0F
        rasterDesc.IsDepthClipEnabled = True
        rasterDesc.FillMode = SharpDX.Direct3D11.FillMode.Solid
        rasterDesc.IsFrontCounterClockwise = True
        rasterDesc.IsMultisampleEnabled = True
        rasterDesc.IsScissorEnabled = False

        rasterDesc.SlopeScaledDepthBias = 0.0F

        ' The old state is released before the new one is created. The context already holds the
        ' old state until the binding below replaces it.
        If Not Me.RasterState Is Nothing Then Me.RasterState.Dispose()
        Me.RasterState = New SharpDX.Direct3D11.RasterizerState(Me.Device, rasterDesc)
        Me.DeviceContext.Rasterizer.State = Me.RasterState
    End Sub
    ''' <summary>
    ''' Rebuilds the rasterizer state with zero constant bias and zero slope bias, so the
    ''' DepthBiasClamp of 10 has nothing to limit, then disposes the old state and binds the new
    ''' one.
    ''' </summary>
    Public Sub TurnOffDepthBias(ByVal inValue As Integer)
        Dim rasterDesc As SharpDX.Direct3D11.RasterizerStateDescription
        rasterDesc = New SharpDX.Direct3D11.RasterizerStateDescription()
        rasterDesc.IsAntialiasedLineEnabled = True
        rasterDesc.CullMode = SharpDX.Direct3D11.CullMode.Back
        rasterDesc.DepthBias = 0  'try 10000000 as require.
        rasterDesc.DepthBiasClamp = 10.0F
        rasterDesc.IsDepthClipEnabled = True
        rasterDesc.FillMode = SharpDX.Direct3D11.FillMode.Solid
        rasterDesc.IsFrontCounterClockwise = True
        rasterDesc.IsMultisampleEnabled = True
        rasterDesc.IsScissorEnabled = False

        rasterDesc.SlopeScaledDepthBias = 0.0F

        ' Same replace-and-bind order as TurnOnDepthBias, so any RasterState reference taken
        ' before this call now points at a released object.
        If Not Me.RasterState Is Nothing Then Me.RasterState.Dispose()
        Me.RasterState = New SharpDX.Direct3D11.RasterizerState(Me.Device, rasterDesc)
        Me.DeviceContext.Rasterizer.State = Me.RasterState
    End Sub
    ''' <summary>
    ''' Binds the blend-disabled state with the same zero factor and full sample mask, so output
    ''' colour replaces the target's colour outright.
    ''' </summary>
    Public Sub TurnOffAlphaBlending()
        'Creates a blend factor
        Dim blendFactor = New SharpDX.Color4(0.0F, 0.0F, 0.0F, 0.0F)
        Dim sampleMask As Integer
        sampleMask = &HFFFFFFFF
        'Turn off alpha blending
        DeviceContext.OutputMerger.SetBlendState(Me.alphaDisableBlendingState, blendFactor, sampleMask)
    End Sub
    ''' <summary>
    ''' MemberwiseClone copies field references, so the clone and the original share one device,
    ''' swap chain and set of states. Calling Shutdown or Dispose on either one releases them for
    ''' both.
    ''' </summary>
    Public Function Clone() As Object Implements Global.System.ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
    ''' <summary>
    ''' Releases every Direct3D object still held, leaving full screen before the swap chain goes.
    ''' Fields are not set to Nothing, so a second call would reach the same objects again.
    ''' </summary>
    Public Sub Dispose() Implements Global.System.IDisposable.Dispose
        If Not m_SwapChain Is Nothing Then m_SwapChain.SetFullscreenState(False, Nothing)
        If Not m_SwapChain Is Nothing Then m_SwapChain.Dispose()
        If Not m_Device Is Nothing Then m_Device.Dispose()
        ' DeviceContext is released here as well, while Shutdown leaves it in place.
        If Not m_DeviceContext Is Nothing Then m_DeviceContext.Dispose()
        If Not m_RenderTargetView Is Nothing Then m_RenderTargetView.Dispose()
        If Not m_DepthStencilView Is Nothing Then m_DepthStencilView.Dispose()
        If Not m_DepthStencilBuffer Is Nothing Then m_DepthStencilBuffer.Dispose()
        If Not m_DepthStencilState Is Nothing Then m_DepthStencilState.Dispose()
        If Not m_RasterState Is Nothing Then m_RasterState.Dispose()

        If Not m_depthDisabledStencilState Is Nothing Then m_depthDisabledStencilState.Dispose()
        If Not m_alphaEnableBlendingState Is Nothing Then m_alphaEnableBlendingState.Dispose()
        If Not m_alphaDisableBlendingState Is Nothing Then m_alphaDisableBlendingState.Dispose()
    End Sub
End Class
End Namespace
