#Region " Usings "

Imports SharpDX
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI
Imports ZENLELIX.ZenvoTia.DX11.System

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' Blends a texture with the reflection render texture (Shaders\Reflection.hlsl). Graphics
    ''' initializes and releases it; it has no Render of its own.
    ''' </summary>
    Public Class ReflectionShader
        Implements IDisposable

#Region " Fields "

        ''' <summary>
        ''' Unlike LightShader, this shader keeps a separate buffer for the reflection view matrix.
        ''' </summary>
        Private m_VertexShader As VertexShader
        Private m_PixelShader As PixelShader
        Private m_Layout As InputLayout
        Private m_SamplerState As SamplerState
        Private m_MatrixBuffer As SharpDX.Direct3D11.Buffer
        Private m_ReflectionBuffer As SharpDX.Direct3D11.Buffer

#End Region 'Fields

#Region " Methods "

        Public Function Initialize(ByVal device As Device, ByVal windowHandle As IntPtr) As Boolean
            Try
                ' The layout reads only POSITION and TEXCOORD, so the bound vertices need no
                ' normal.
                Dim inputElements As InputElement() = {VertexElement("POSITION", Format.R32G32B32_Float),
                                                       VertexElement("TEXCOORD", Format.R32G32_Float)}
                CompileShaders(device, SystemConfiguration.ShadersFilePath & "Reflection.hlsl", "Reflection", inputElements, m_VertexShader, m_PixelShader, m_Layout)
                ' Wrap addressing repeats texture coordinates that fall outside the 0 to 1 range.
                m_SamplerState = CreateSampler(device, TextureAddressMode.Wrap)
                ' A Matrix is 64 bytes, already a multiple of 16, so the reflection buffer needs
                ' no padding.
                m_MatrixBuffer = CreateConstantBuffer(device, Utilities.SizeOf(Of MatrixBuffer)())
                ' cbuffer ReflectionBuffer holds the reflection view matrix.
                m_ReflectionBuffer = CreateConstantBuffer(device, Utilities.SizeOf(Of Matrix)())
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Buffers, sampler, layout and shaders are released in the reverse order of their
        ''' creation.
        ''' </summary>
        Public Sub Shuddown()
            Release(m_ReflectionBuffer)
            Release(m_MatrixBuffer)
            Release(m_SamplerState)
            Release(m_Layout)
            Release(m_PixelShader)
            Release(m_VertexShader)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Shuddown()
        End Sub

#End Region 'Methods

    End Class
End Namespace
