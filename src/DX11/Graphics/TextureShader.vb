#Region " Usings "

Imports SharpDX
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI
Imports ZENLELIX.ZenvoTia.DX11.System

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' Draws a texture unlit (Shaders\Texture.hlsl); RenderToTexture draws the models with it. Call
    ''' Initialize before Render, and Shuddown or Dispose to release the shaders.
    ''' </summary>
    Public Class TextureShader
        Implements IDisposable

#Region " Fields "

        Private m_VertexShader As VertexShader
        Private m_PixelShader As PixelShader
        Private m_Layout As InputLayout
        Private m_SamplerState As SamplerState
        Private m_MatrixBuffer As SharpDX.Direct3D11.Buffer

#End Region 'Fields

#Region " Methods "

        ''' <summary>
        ''' Any exception from compiling or creating resources returns False; fields already
        ''' assigned before the failure stay set, and Shuddown can still release them because
        ''' Release skips Nothing.
        ''' </summary>
        Public Function Initialize(ByVal device As Device, ByVal windowHandle As IntPtr) As Boolean
            Try
                ' The models' buffers also hold normals; the stride of their binding skips them.
                Dim inputElements As InputElement() = {VertexElement("POSITION", Format.R32G32B32_Float),
                                                       VertexElement("TEXCOORD", Format.R32G32_Float)}
                CompileShaders(device, SystemConfiguration.ShadersFilePath & "Texture.hlsl", "Texture", inputElements, m_VertexShader, m_PixelShader, m_Layout)
                ' Wrap repeats the texture outside 0 to 1, so a coordinate of u = 1.25 samples the
                ' same texel as u = 0.25.
                m_SamplerState = CreateSampler(device, TextureAddressMode.Wrap)
                ' Three 4x4 float matrices take 3 × 64 = 192 bytes, a multiple of 16 as the
                ' constant buffer needs.
                m_MatrixBuffer = CreateConstantBuffer(device, Utilities.SizeOf(Of MatrixBuffer)())
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function Render(ByVal deviceContext As DeviceContext, ByVal indexCount As Integer, ByVal worldMatrix As Matrix, ByVal viewMatrix As Matrix, ByVal projectionMatrix As Matrix,
                               ByVal texture As ShaderResourceView) As Boolean
            ' WriteDiscard replaces the buffer's whole contents on each call, so every draw sees
            ' only the matrices passed to this Render.
            WriteConstantBuffer(deviceContext, m_MatrixBuffer, New MatrixBuffer(worldMatrix, viewMatrix, projectionMatrix))
            deviceContext.VertexShader.SetConstantBuffer(0, m_MatrixBuffer)
            deviceContext.PixelShader.SetShaderResource(0, texture)
            deviceContext.InputAssembler.InputLayout = m_Layout
            deviceContext.VertexShader.Set(m_VertexShader)
            deviceContext.PixelShader.Set(m_PixelShader)
            deviceContext.PixelShader.SetSampler(0, m_SamplerState)
            ' Reads indexCount indices from index 0 with no base vertex offset; the model's vertex
            ' buffer, index buffer and topology must already be bound, since Render sets none of
            ' them.
            deviceContext.DrawIndexed(indexCount, 0, 0)
            Return True
        End Function

        ''' <summary>
        ''' Each Release clears its field, so calling Shuddown twice, or after a failed Initialize,
        ''' disposes nothing twice.
        ''' </summary>
        Public Sub Shuddown()
            Release(m_MatrixBuffer)
            Release(m_SamplerState)
            Release(m_Layout)
            Release(m_PixelShader)
            Release(m_VertexShader)
        End Sub

        ''' <summary>
        ''' Dispose only calls Shuddown, so the two may be mixed or repeated.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Shuddown()
        End Sub

#End Region 'Methods

    End Class
End Namespace
