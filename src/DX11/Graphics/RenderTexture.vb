#Region " Usings "

Imports SharpDX
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' A texture that is both a render target and a shader resource, for the reflection pass.
    ''' Call Initialize first, and Shutdown or Dispose to release the texture and its views.
    ''' </summary>
    Public Class RenderTexture
        Implements IDisposable

#Region " Fields "

        Private m_RenderTargetTexture As Texture2D
        Private m_RenderTargetView As RenderTargetView
        Private m_ShaderResourceView As ShaderResourceView

#End Region 'Fields

#Region " Methods "

        Public Function Initialize(ByVal device As Device, ByVal width As Integer, ByVal height As Integer) As Boolean
            Try
                ' The texture has one mip level and no multisampling. Because it is bound both as
                ' render target and as shader resource, the same pixels can be drawn in one pass
                ' and sampled in the next.
                Dim textureDesc As New Texture2DDescription()
                textureDesc.Width = width
                textureDesc.Height = height
                textureDesc.MipLevels = 1
                textureDesc.ArraySize = 1
                textureDesc.Format = Format.R8G8B8A8_UNorm
                textureDesc.SampleDescription = New SampleDescription(1, 0)
                textureDesc.Usage = ResourceUsage.Default
                textureDesc.BindFlags = BindFlags.RenderTarget Or BindFlags.ShaderResource
                textureDesc.CpuAccessFlags = CpuAccessFlags.None
                textureDesc.OptionFlags = ResourceOptionFlags.None

                ' Both views are created on this one texture, so what SetRenderTarget draws is
                ' what the shader resource view reads.
                m_RenderTargetTexture = New Texture2D(device, textureDesc)
                m_RenderTargetView = New RenderTargetView(device, m_RenderTargetTexture)
                m_ShaderResourceView = New ShaderResourceView(device, m_RenderTargetTexture)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Binds the texture as render target together with the given depth view.
        ''' </summary>
        Public Sub SetRenderTarget(ByVal deviceContext As DeviceContext, ByVal depthStencilView As DepthStencilView)
            ' Direct3D requires the depth view to match the width and height passed to Initialize.
            ' Binding this target replaces the back buffer, which the caller has to bind again
            ' afterwards.
            deviceContext.OutputMerger.SetTargets(depthStencilView, m_RenderTargetView)
        End Sub

        Public Sub ClearRendertarget(ByVal deviceContext As DeviceContext, ByVal depthStencilView As DepthStencilView,
                                     ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
            deviceContext.ClearRenderTargetView(m_RenderTargetView, New Color4(red, green, blue, alpha))
            ' Only depth is cleared, to 1.0, the far end of the range, so every new pixel passes a
            ' less-than test; the stencil is left as it was.
            deviceContext.ClearDepthStencilView(depthStencilView, DepthStencilClearFlags.Depth, 1.0F, 0)
        End Sub

        Public Sub Shutdown()
            ' Both views are released before the texture they were created on.
            Release(m_ShaderResourceView)
            Release(m_RenderTargetView)
            Release(m_RenderTargetTexture)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Shutdown()
        End Sub

#End Region 'Methods

    End Class
End Namespace
