' Stand-in for SharpDX's SharpDX.Direct3D11 namespace: devices, resources and views. Direct3D is the
' renderer and the device, which these Linux machines lack; this file is written from the project's
' callers, and only what they call is here. Textures keep their descriptions, resources their data.

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Namespace SharpDX.Direct3D11

#Region " Enums "

    <Flags()>
    Public Enum DeviceCreationFlags
        None = 0
    End Enum

    Public Enum ResourceUsage
        [Default] = 0
        Dynamic = 2
    End Enum

    <Flags()>
    Public Enum BindFlags
        None = 0
        VertexBuffer = 1
        IndexBuffer = 2
        ConstantBuffer = 4
        ShaderResource = 8
        RenderTarget = 32
        DepthStencil = 64
    End Enum

    <Flags()>
    Public Enum CpuAccessFlags
        None = 0
        Write = &H10000
    End Enum

    <Flags()>
    Public Enum ResourceOptionFlags
        None = 0
        [Shared] = 2
    End Enum

    Public Enum ImageFileFormat
        Png = 3
    End Enum

    Public Enum DepthStencilViewDimension
        Texture2D = 3
    End Enum

#End Region 'Enums

#Region " Descriptions "

    Public Structure Texture2DDescription
        Public Width As Integer
        Public Height As Integer
        Public MipLevels As Integer
        Public ArraySize As Integer
        Public Format As SharpDX.DXGI.Format
        Public SampleDescription As SharpDX.DXGI.SampleDescription
        Public Usage As ResourceUsage
        Public BindFlags As BindFlags
        Public CpuAccessFlags As CpuAccessFlags
        Public OptionFlags As ResourceOptionFlags
    End Structure

    Public Structure BufferDescription
        Public Usage As ResourceUsage
        Public SizeInBytes As Integer
        Public BindFlags As BindFlags
        Public CpuAccessFlags As CpuAccessFlags
        Public OptionFlags As ResourceOptionFlags
        Public StructureByteStride As Integer
    End Structure

    Public Structure DepthStencilViewDescription
        Public Format As SharpDX.DXGI.Format
        Public Dimension As DepthStencilViewDimension
        Public Texture2D As Texture2DResource

        Public Structure Texture2DResource
            Public MipSlice As Integer
        End Structure
    End Structure

    Public Structure VertexBufferBinding
        ''' <summary>Nothing reads the bound buffers back, so the binding keeps nothing.</summary>
        Public Sub New(ByVal buffer As Buffer, ByVal stride As Integer, ByVal offset As Integer)
        End Sub
    End Structure

#End Region 'Descriptions

#Region " Device "

    ''' <summary>Anything made by a Device; it can be disposed more than once.</summary>
    Public MustInherit Class DeviceChild
        Implements IDisposable

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Creation always succeeds; the device has one immediate context.</summary>
    Public Class Device
        Implements IDisposable

        Private Sub New()
            ImmediateContext = New DeviceContext()
        End Sub

        Public ReadOnly Property ImmediateContext As DeviceContext
        Public ReadOnly Property IsDisposed As Boolean

        ''' <summary>
        ''' Makes a device and a swap chain whose back buffer has the mode's width, height and format
        ''' and the description's sample count and quality.
        ''' </summary>
        Public Shared Sub CreateWithSwapChain(ByVal driverType As SharpDX.Direct3D.DriverType,
                                              ByVal flags As DeviceCreationFlags,
                                              ByVal desc As SharpDX.DXGI.SwapChainDescription,
                                              ByRef device As Device,
                                              ByRef swapChain As SharpDX.DXGI.SwapChain)
            device = New Device()
            swapChain = New SharpDX.DXGI.SwapChain(desc)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _IsDisposed = True
        End Sub
    End Class

#End Region 'Device

#Region " Resources "

    ''' <summary>Base of Buffer and Texture2D. Data holds the resource's bytes when it has any.</summary>
    Public MustInherit Class Resource
        Inherits DeviceChild

        Friend m_Data As Byte()
        Friend m_MapHandle As GCHandle

        Public ReadOnly Property Data As Byte()
            Get
                Return m_Data
            End Get
        End Property

        ''' <summary>Returns the swap chain's back buffer: a render-target Texture2D of its mode's size.</summary>
        Public Shared Function FromSwapChain(Of T As Resource)(ByVal swapChain As SharpDX.DXGI.SwapChain, ByVal index As Integer) As T
            If swapChain Is Nothing Then Throw New ArgumentNullException("swapChain")
            Dim sc As SharpDX.DXGI.SwapChainDescription = swapChain.Description
            Dim desc As New Texture2DDescription()
            desc.Width = sc.ModeDescription.Width
            desc.Height = sc.ModeDescription.Height
            desc.MipLevels = 1
            desc.ArraySize = 1
            desc.Format = sc.ModeDescription.Format
            desc.SampleDescription = sc.SampleDescription
            desc.Usage = ResourceUsage.Default
            desc.BindFlags = BindFlags.RenderTarget
            Return CType(CObj(New Texture2D(Nothing, desc)), T)
        End Function

        ''' <summary>
        ''' Writes the texture as a PNG image of its Width x Height. Nothing is drawn here, so the
        ''' image holds the colour the texture was last cleared to (through CopyResource), or is
        ''' blank when the texture holds no R8G8B8A8 or B8G8R8A8 pixel data.
        ''' </summary>
        Public Shared Sub ToFile(ByVal context As DeviceContext, ByVal resource As Resource, ByVal format As ImageFileFormat, ByVal fileName As String)
            Dim tex As Texture2D = TryCast(resource, Texture2D)
            If tex Is Nothing Then Throw New ArgumentException("Only a Texture2D can be saved.", "resource")
            If format <> ImageFileFormat.Png Then Throw New NotSupportedException("The stand-in writes PNG files only.")
            Dim desc As Texture2DDescription = tex.Description
            Using bmp As New Bitmap(desc.Width, desc.Height, PixelFormat.Format32bppArgb)
                Dim swapRB As Boolean = (desc.Format = SharpDX.DXGI.Format.R8G8B8A8_UNorm)
                If tex.Data IsNot Nothing AndAlso (swapRB OrElse desc.Format = SharpDX.DXGI.Format.B8G8R8A8_UNorm) Then
                    Dim bits As BitmapData = bmp.LockBits(New System.Drawing.Rectangle(0, 0, desc.Width, desc.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
                    Try
                        Dim row(desc.Width * 4 - 1) As Byte
                        For y As Integer = 0 To desc.Height - 1
                            If y * tex.RowPitch + row.Length > tex.Data.Length Then Exit For
                            Array.Copy(tex.Data, y * tex.RowPitch, row, 0, row.Length)
                            If swapRB Then
                                For x As Integer = 0 To row.Length - 1 Step 4
                                    Dim r As Byte = row(x)
                                    row(x) = row(x + 2)
                                    row(x + 2) = r
                                Next
                            End If
                            Marshal.Copy(row, 0, bits.Scan0 + y * bits.Stride, row.Length)
                        Next
                    Finally
                        bmp.UnlockBits(bits)
                    End Try
                End If
                bmp.Save(fileName, ImageFormat.Png)
            End Using
        End Sub

        Public Overrides Sub Dispose()
            If m_MapHandle.IsAllocated Then m_MapHandle.Free()
            MyBase.Dispose()
        End Sub
    End Class

    ''' <summary>A buffer keeps its bytes in Data; mapping it hands out a stream over them.</summary>
    Public Class Buffer
        Inherits Resource

        ''' <summary>Makes a zeroed buffer of SizeInBytes bytes; a size of 0 or less throws, as Direct3D does.</summary>
        Public Sub New(ByVal device As Device, ByVal description As BufferDescription)
            If description.SizeInBytes <= 0 Then Throw New ArgumentException("SizeInBytes must be greater than 0.", "description")
            m_Data = New Byte(description.SizeInBytes - 1) {}
        End Sub

        ''' <summary>Makes a Default buffer holding a copy of the array's bytes.</summary>
        Public Shared Function Create(Of T As Structure)(ByVal device As Device, ByVal bindFlags As BindFlags, ByVal data() As T) As Buffer
            If data Is Nothing Then Throw New ArgumentNullException("data")
            Dim desc As New BufferDescription()
            desc.Usage = ResourceUsage.Default
            desc.SizeInBytes = SharpDX.Utilities.SizeOf(Of T)() * data.Length
            desc.BindFlags = bindFlags
            Dim buffer As New Buffer(device, desc)
            Dim handle As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
            Try
                Marshal.Copy(handle.AddrOfPinnedObject(), buffer.m_Data, 0, desc.SizeInBytes)
            Finally
                handle.Free()
            End Try
            Return buffer
        End Function
    End Class

    ''' <summary>A 2D texture; Data holds its pixels (RowPitch bytes a row) only when created with data.</summary>
    Public Class Texture2D
        Inherits Resource

        Public Sub New(ByVal device As Device, ByVal description As Texture2DDescription)
            Me.Description = description
        End Sub

        ''' <summary>Copies the first rectangle: Height rows of Pitch bytes from its DataPointer.</summary>
        Public Sub New(ByVal device As Device, ByVal description As Texture2DDescription, ByVal ParamArray data() As SharpDX.DataRectangle)
            Me.New(device, description)
            If data IsNot Nothing AndAlso data.Length > 0 AndAlso data(0).DataPointer <> IntPtr.Zero Then
                m_RowPitch = data(0).Pitch
                m_Data = New Byte(m_RowPitch * description.Height - 1) {}
                Marshal.Copy(data(0).DataPointer, m_Data, 0, m_Data.Length)
            End If
        End Sub

        Friend m_RowPitch As Integer

        Public ReadOnly Property Description As Texture2DDescription

        Public ReadOnly Property RowPitch As Integer
            Get
                Return m_RowPitch
            End Get
        End Property
    End Class

#End Region 'Resources

#Region " Views "

    ''' <summary>Base of the views: each keeps the resource it views.</summary>
    Public MustInherit Class ResourceView
        Inherits DeviceChild

        Protected Sub New(ByVal resource As Resource)
            If resource Is Nothing Then Throw New ArgumentNullException("resource")
            Me.Resource = resource
        End Sub

        Public ReadOnly Property Resource As Resource
    End Class

    Public Class RenderTargetView
        Inherits ResourceView

        Public Sub New(ByVal device As Device, ByVal resource As Resource)
            MyBase.New(resource)
        End Sub
    End Class

    Public Class DepthStencilView
        Inherits ResourceView

        Public Sub New(ByVal device As Device, ByVal resource As Resource)
            MyBase.New(resource)
        End Sub
    End Class

    Public Class ShaderResourceView
        Inherits ResourceView

        Public Sub New(ByVal device As Device, ByVal resource As Resource)
            MyBase.New(resource)
        End Sub

        ''' <summary>
        ''' Reads the file (FileNotFoundException when it is missing) and makes a view of a texture of
        ''' the image's size: from the header of a DDS file, else from System.Drawing. A file that is
        ''' neither throws InvalidDataException.
        ''' </summary>
        Public Shared Function FromFile(ByVal device As Device, ByVal fileName As String) As ShaderResourceView
            Dim bytes As Byte() = File.ReadAllBytes(fileName)
            Dim width, height As Integer
            If bytes.Length >= 20 AndAlso bytes(0) = AscW("D"c) AndAlso bytes(1) = AscW("D"c) AndAlso bytes(2) = AscW("S"c) AndAlso bytes(3) = AscW(" "c) Then
                height = BitConverter.ToInt32(bytes, 12)
                width = BitConverter.ToInt32(bytes, 16)
            Else
                Try
                    Using ms As New MemoryStream(bytes), img As Image = Image.FromStream(ms)
                        width = img.Width
                        height = img.Height
                    End Using
                Catch ex As Exception
                    Throw New InvalidDataException("Not a DDS file nor an image: " & fileName, ex)
                End Try
            End If
            If width <= 0 OrElse height <= 0 Then Throw New InvalidDataException("Bad image size in " & fileName)
            Dim desc As New Texture2DDescription()
            desc.Width = width
            desc.Height = height
            desc.MipLevels = 1
            desc.ArraySize = 1
            desc.Format = SharpDX.DXGI.Format.R8G8B8A8_UNorm
            desc.SampleDescription = New SharpDX.DXGI.SampleDescription(1, 0)
            desc.Usage = ResourceUsage.Default
            desc.BindFlags = BindFlags.ShaderResource
            Return New ShaderResourceView(device, New Texture2D(device, desc))
        End Function
    End Class

#End Region 'Views

End Namespace
