' Stand-in for SharpDX's SharpDX.Direct3D11 namespace: the device context and its pipeline stages.
' Direct3D is the renderer and the device, which these Linux machines lack; this file is written
' from the project's callers, and only what they call is here. The context keeps what is bound so
' that it can be read back; draws draw nothing, and clearing a target fills its pixels.

Imports System.Runtime.InteropServices

Namespace SharpDX.Direct3D11

#Region " Enums "

    Public Enum MapMode
        WriteDiscard = 4
    End Enum

    <Flags()>
    Public Enum MapFlags
        None = 0
    End Enum

    <Flags()>
    Public Enum DepthStencilClearFlags
        Depth = 1
    End Enum

#End Region 'Enums

#Region " DeviceContext "

    Public Class DeviceContext
        Implements IDisposable

        Public ReadOnly Property InputAssembler As New InputAssemblerStage()
        Public ReadOnly Property OutputMerger As New OutputMergerStage()
        Public ReadOnly Property Rasterizer As New RasterizerStage()
        Public ReadOnly Property VertexShader As New VertexShaderStage()
        Public ReadOnly Property PixelShader As New PixelShaderStage()

        ''' <summary>Sum of the index counts given to DrawIndexed.</summary>
        Public ReadOnly Property DrawnIndexCount As Long

        Public Sub ClearDepthStencilView(ByVal view As DepthStencilView, ByVal flags As DepthStencilClearFlags, ByVal depth As Single, ByVal stencil As Byte)
            If view Is Nothing Then Throw New ArgumentNullException("view")
        End Sub

        ''' <summary>
        ''' Fills the target texture with the colour, four bytes a pixel in the order of its format
        ''' (B8G8R8A8, else R8G8B8A8), each channel rounded to a byte.
        ''' </summary>
        Public Sub ClearRenderTargetView(ByVal view As RenderTargetView, ByVal color As SharpDX.Color4)
            If view Is Nothing Then Throw New ArgumentNullException("view")
            Dim target As Texture2D = TryCast(view.Resource, Texture2D)
            If target Is Nothing Then Return
            Dim desc As Texture2DDescription = target.Description
            Dim pixel As Single() = {color.Red, color.Green, color.Blue, color.Alpha}
            If desc.Format = SharpDX.DXGI.Format.B8G8R8A8_UNorm Then pixel = {color.Blue, color.Green, color.Red, color.Alpha}
            target.m_RowPitch = desc.Width * 4
            If target.m_Data Is Nothing OrElse target.m_Data.Length <> target.m_RowPitch * desc.Height Then
                target.m_Data = New Byte(target.m_RowPitch * desc.Height - 1) {}
            End If
            Dim data As Byte() = target.m_Data
            If data.Length = 0 Then Return
            For i As Integer = 0 To 3
                data(i) = CByte(Math.Round(Math.Min(Math.Max(pixel(i), 0.0F), 1.0F) * 255))
            Next
            ' Doubles the filled part until the whole texture holds the pixel.
            Dim filled As Integer = 4
            While filled < data.Length
                Dim count As Integer = Math.Min(filled, data.Length - filled)
                Array.Copy(data, 0, data, filled, count)
                filled += count
            End While
        End Sub

        ''' <summary>Draws nothing (there is no renderer); counts the indices.</summary>
        Public Sub DrawIndexed(ByVal indexCount As Integer, ByVal startIndexLocation As Integer, ByVal baseVertexLocation As Integer)
            _DrawnIndexCount += indexCount
        End Sub

        ''' <summary>Copies a texture's pixel bytes into a texture of the same size; anything else copies nothing.</summary>
        Public Sub CopyResource(ByVal source As Resource, ByVal destination As Resource)
            If source Is Nothing Then Throw New ArgumentNullException("source")
            If destination Is Nothing Then Throw New ArgumentNullException("destination")
            Dim src As Texture2D = TryCast(source, Texture2D)
            Dim dst As Texture2D = TryCast(destination, Texture2D)
            If src IsNot Nothing AndAlso dst IsNot Nothing AndAlso src.Data IsNot Nothing AndAlso
               src.Description.Width = dst.Description.Width AndAlso src.Description.Height = dst.Description.Height Then
                dst.m_Data = CType(src.Data.Clone(), Byte())
                dst.m_RowPitch = src.RowPitch
            End If
        End Sub

        ''' <summary>
        ''' Pins the resource's bytes until UnmapSubresource and hands out a writable stream over them.
        ''' A resource without bytes (a texture made without data) or one already mapped throws.
        ''' </summary>
        Public Function MapSubresource(ByVal resource As Resource, ByVal mapMode As MapMode, ByVal mapFlags As MapFlags, ByRef stream As SharpDX.DataStream) As SharpDX.DataBox
            If resource Is Nothing Then Throw New ArgumentNullException("resource")
            If resource.Data Is Nothing Then Throw New ArgumentException("The resource holds no data to map.", "resource")
            If resource.m_MapHandle.IsAllocated Then Throw New InvalidOperationException("The resource is already mapped.")
            resource.m_MapHandle = GCHandle.Alloc(resource.Data, GCHandleType.Pinned)
            Dim ptr As IntPtr = resource.m_MapHandle.AddrOfPinnedObject()
            Dim length As Integer = resource.Data.Length
            stream = New SharpDX.DataStream(ptr, length, True, True)
            Dim pitch As Integer = length
            If TypeOf resource Is Texture2D Then pitch = CType(resource, Texture2D).RowPitch
            Return New SharpDX.DataBox(ptr, pitch, length)
        End Function

        Public Sub UnmapSubresource(ByVal resource As Resource, ByVal subresource As Integer)
            If resource Is Nothing Then Throw New ArgumentNullException("resource")
            If resource.m_MapHandle.IsAllocated Then resource.m_MapHandle.Free()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

#End Region 'DeviceContext

#Region " Stages "

    ''' <summary>Nothing reads the bound buffers back, so only topology and layout are kept.</summary>
    Public Class InputAssemblerStage
        Public Property PrimitiveTopology As SharpDX.Direct3D.PrimitiveTopology
        Public Property InputLayout As InputLayout

        Public Sub SetVertexBuffers(ByVal slot As Integer, ByVal binding As VertexBufferBinding)
        End Sub

        Public Sub SetIndexBuffer(ByVal buffer As Buffer, ByVal format As SharpDX.DXGI.Format, ByVal offset As Integer)
        End Sub
    End Class

    Public Class OutputMergerStage
        Public ReadOnly Property RenderTargetView As RenderTargetView
        Public Property DepthStencilState As DepthStencilState
        Public ReadOnly Property BlendState As BlendState

        Public Sub SetTargets(ByVal depthStencilView As DepthStencilView, ByVal renderTargetView As RenderTargetView)
            _RenderTargetView = renderTargetView
        End Sub

        Public Sub SetDepthStencilState(ByVal state As DepthStencilState)
            SetDepthStencilState(state, 0)
        End Sub

        Public Sub SetDepthStencilState(ByVal state As DepthStencilState, ByVal reference As Integer)
            DepthStencilState = state
        End Sub

        Public Sub SetBlendState(ByVal state As BlendState)
            _BlendState = state
        End Sub

        Public Sub SetBlendState(ByVal state As BlendState, ByVal blendFactor As SharpDX.Color4, ByVal sampleMask As Integer)
            _BlendState = state
        End Sub
    End Class

    Public Class RasterizerStage
        Private m_Viewports As SharpDX.ViewportF() = New SharpDX.ViewportF() {}

        Public Property State As RasterizerState

        ''' <summary>Makes this the only viewport.</summary>
        Public Sub SetViewport(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal minZ As Single, ByVal maxZ As Single)
            m_Viewports = New SharpDX.ViewportF() {New SharpDX.ViewportF(x, y, width, height, minZ, maxZ)}
        End Sub

        ''' <summary>A copy of the viewports set; empty before any SetViewport.</summary>
        Public Function GetViewports() As SharpDX.ViewportF()
            Return CType(m_Viewports.Clone(), SharpDX.ViewportF())
        End Function
    End Class

    ''' <summary>Slots shared by the vertex and pixel shader stages; the samplers are kept.</summary>
    Public MustInherit Class CommonShaderStage
        Private ReadOnly m_Samplers(15) As SamplerState

        Public Sub SetConstantBuffer(ByVal slot As Integer, ByVal buffer As Buffer)
        End Sub

        Public Sub SetShaderResource(ByVal slot As Integer, ByVal view As ShaderResourceView)
        End Sub

        Public Sub SetSampler(ByVal slot As Integer, ByVal sampler As SamplerState)
            m_Samplers(slot) = sampler
        End Sub

        ''' <summary>What was set at the slots; Nothing where unset.</summary>
        Public Function GetSamplers(ByVal startSlot As Integer, ByVal count As Integer) As SamplerState()
            Dim result(count - 1) As SamplerState
            Array.Copy(m_Samplers, startSlot, result, 0, count)
            Return result
        End Function
    End Class

    Public Class VertexShaderStage
        Inherits CommonShaderStage

        Public Sub [Set](ByVal shader As VertexShader)
        End Sub
    End Class

    Public Class PixelShaderStage
        Inherits CommonShaderStage

        Public Sub [Set](ByVal shader As PixelShader)
        End Sub
    End Class

#End Region 'Stages

End Namespace
