#Region " Usings "

Imports SharpDX
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI
Imports ZENLELIX.ZenvoTia.DX11.System

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' Lights a texture and darkens what the depth map shows in shadow (Shaders\Shadow.hlsl).
    ''' Graphics initializes and releases it; it has no Render of its own.
    ''' </summary>
    Public Class ShadowShaderClass

#Region " Fields "

        Private m_VertexShader As VertexShader
        Private m_PixelShader As PixelShader
        Private m_Layout As InputLayout
        Private m_SamplerStateClamp As SamplerState
        Private m_SamplerStateWrap As SamplerState
        Private m_MatrixBuffer As SharpDX.Direct3D11.Buffer
        Private m_LightPositionBuffer As SharpDX.Direct3D11.Buffer
        Private m_LightBuffer As SharpDX.Direct3D11.Buffer

#End Region 'Fields

#Region " Methods "

        Public Function Initialize(ByVal device As Device, ByVal windowHandle As IntPtr) As Boolean
            Try
                Dim inputElements As InputElement() = {VertexElement("POSITION", Format.R32G32B32_Float),
                                                       VertexElement("TEXCOORD", Format.R32G32_Float),
                                                       VertexElement("NORMAL", Format.R32G32B32_Float)}
                CompileShaders(device, SystemConfiguration.ShadersFilePath & "Shadow.hlsl", "Shadow", inputElements, m_VertexShader, m_PixelShader, m_Layout)
                m_SamplerStateClamp = CreateSampler(device, TextureAddressMode.Clamp)
                m_SamplerStateWrap = CreateSampler(device, TextureAddressMode.Wrap)
                ' cbuffer MatrixBuffer: world, view, projection, light view and light projection.
                m_MatrixBuffer = CreateConstantBuffer(device, Utilities.SizeOf(Of Matrix)() * 5)
                ' cbuffer LightBuffer2: the light position and padding.
                m_LightPositionBuffer = CreateConstantBuffer(device, Utilities.SizeOf(Of Vector4)())
                ' cbuffer LightBuffer: the ambient and diffuse colours.
                m_LightBuffer = CreateConstantBuffer(device, Utilities.SizeOf(Of Vector4)() * 2)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub Shuddown()
            Release(m_LightBuffer)
            Release(m_LightPositionBuffer)
            Release(m_MatrixBuffer)
            Release(m_SamplerStateWrap)
            Release(m_SamplerStateClamp)
            Release(m_Layout)
            Release(m_PixelShader)
            Release(m_VertexShader)
        End Sub

#End Region 'Methods

    End Class
End Namespace
