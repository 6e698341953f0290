#Region " Usings "

Imports SharpDX
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI
Imports ZENLELIX.ZenvoTia.DX11.System

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' Writes each pixel's depth as its colour (Shaders\Depth.hlsl), the depth map of the shadow
    ''' shader. Graphics initializes and releases it; it has no Render of its own.
    ''' </summary>
    Public Class DepthsShaderClass
        Implements IDisposable

#Region " Fields "

        Private m_VertexShader As VertexShader
        Private m_PixelShader As PixelShader
        Private m_Layout As InputLayout
        Private m_MatrixBuffer As SharpDX.Direct3D11.Buffer

#End Region 'Fields

#Region " Methods "

        Public Function Initialize(ByVal device As Device, ByVal windowHandle As IntPtr) As Boolean
            Try
                Dim inputElements As InputElement() = {VertexElement("POSITION", Format.R32G32B32_Float)}
                CompileShaders(device, SystemConfiguration.ShadersFilePath & "Depth.hlsl", "Depth", inputElements, m_VertexShader, m_PixelShader, m_Layout)
                m_MatrixBuffer = CreateConstantBuffer(device, Utilities.SizeOf(Of MatrixBuffer)())
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub Shuddown()
            Release(m_MatrixBuffer)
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
