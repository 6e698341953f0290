' Stand-in for SharpDX's SharpDX.DXGI namespace. DXGI and Direct3D are the renderer and the device,
' which these Linux machines lack; this file is written from the project's callers, and only what
' they call is here. There is one adapter with one output, and Present shows nothing.

Namespace SharpDX.DXGI

#Region " Enums "

    ''' <summary>Pixel formats; the values are those of DXGI_FORMAT.</summary>
    Public Enum Format
        R32G32B32A32_Float = 2
        R32G32B32_Float = 6
        R32G32_Float = 16
        R8G8B8A8_UNorm = 28
        R8G8B8A8_UInt = 30
        R8G8B8A8_SNorm = 31
        R8G8B8A8_SInt = 32
        R32_UInt = 42
        D24_UNorm_S8_UInt = 45
        D16_UNorm = 55
        B8G8R8A8_UNorm = 87
    End Enum

    <Flags()>
    Public Enum DisplayModeEnumerationFlags
        Interlaced = 1
        Scaling = 2
    End Enum

    <Flags()>
    Public Enum Usage
        RenderTargetOutput = &H20
    End Enum

    <Flags()>
    Public Enum SwapChainFlags
        None = 0
    End Enum

    Public Enum SwapEffect
        Discard = 0
    End Enum

    <Flags()>
    Public Enum PresentFlags
        None = 0
    End Enum

#End Region 'Enums

#Region " Structures "

    Public Structure Rational
        Public Numerator As Integer
        Public Denominator As Integer

        Public Sub New(ByVal numerator As Integer, ByVal denominator As Integer)
            Me.Numerator = numerator
            Me.Denominator = denominator
        End Sub
    End Structure

    Public Structure SampleDescription
        Public Count As Integer
        Public Quality As Integer

        Public Sub New(ByVal count As Integer, ByVal quality As Integer)
            Me.Count = count
            Me.Quality = quality
        End Sub
    End Structure

    Public Structure ModeDescription
        Public Width As Integer
        Public Height As Integer
        Public RefreshRate As Rational
        Public Format As Format

        Public Sub New(ByVal width As Integer, ByVal height As Integer, ByVal refreshRate As Rational, ByVal format As Format)
            Me.Width = width
            Me.Height = height
            Me.RefreshRate = refreshRate
            Me.Format = format
        End Sub
    End Structure

    Public Structure AdapterDescription
        Public Description As String
        ''' <summary>Bytes of video memory: 1 GB for the stand-in adapter.</summary>
        Public DedicatedVideoMemory As Long
    End Structure

    Public Structure SwapChainDescription
        Public BufferCount As Integer
        Public ModeDescription As ModeDescription
        Public Usage As Usage
        Public OutputHandle As IntPtr
        Public SampleDescription As SampleDescription
        Public IsWindowed As Boolean
        Public Flags As SwapChainFlags
        Public SwapEffect As SwapEffect
    End Structure

#End Region 'Structures

#Region " Classes "

    ''' <summary>Lists the single stand-in adapter (index 0).</summary>
    Public Class Factory
        Implements IDisposable

        Public Sub New()
        End Sub

        ''' <summary>Only index 0 exists; any other index throws, as DXGI reports "not found".</summary>
        Public Function GetAdapter(ByVal index As Integer) As Adapter
            If index <> 0 Then Throw New ArgumentOutOfRangeException("index", "The stand-in has one adapter, index 0.")
            Return New Adapter()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Adapter
        Implements IDisposable

        Friend Sub New()
        End Sub

        Public ReadOnly Property Description As AdapterDescription
            Get
                Dim desc As New AdapterDescription()
                desc.Description = "Direct3D stand-in"
                desc.DedicatedVideoMemory = 1073741824L
                Return desc
            End Get
        End Property

        ''' <summary>Only index 0 exists; any other index throws.</summary>
        Public Function GetOutput(ByVal index As Integer) As Output
            If index <> 0 Then Throw New ArgumentOutOfRangeException("index", "The stand-in adapter has one output, index 0.")
            Return New Output()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Output
        Implements IDisposable

        Friend Sub New()
        End Sub

        ''' <summary>A few fixed modes at 60 Hz, in the format asked for.</summary>
        Public Function GetDisplayModeList(ByVal format As Format, ByVal flags As DisplayModeEnumerationFlags) As ModeDescription()
            Dim rate As New Rational(60, 1)
            Return New ModeDescription() {
                New ModeDescription(800, 600, rate, format),
                New ModeDescription(1024, 768, rate, format),
                New ModeDescription(1280, 1024, rate, format),
                New ModeDescription(1920, 1080, rate, format)}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Made by SharpDX.Direct3D11.Device.CreateWithSwapChain. It keeps its description; Present only
    ''' counts frames, since nothing is shown.
    ''' </summary>
    Public Class SwapChain
        Implements IDisposable

        Friend Sub New(ByVal description As SwapChainDescription)
            Me.Description = description
        End Sub

        Public ReadOnly Property Description As SwapChainDescription
        Public ReadOnly Property PresentCount As Integer
        Public ReadOnly Property IsDisposed As Boolean

        Public Sub Present(ByVal syncInterval As Integer, ByVal flags As PresentFlags)
            If IsDisposed Then Throw New ObjectDisposedException("SwapChain")
            _PresentCount += 1
        End Sub

        ''' <summary>There is no full-screen mode to leave or enter.</summary>
        Public Sub SetFullscreenState(ByVal isFullscreen As Boolean, ByVal target As Output)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _IsDisposed = True
        End Sub
    End Class

#End Region 'Classes

End Namespace
