#Region " Usings "

Imports System.Runtime.InteropServices
Imports SharpDX
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI
Imports ZENLELIX.ZenvoTia.DX11.System

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' Draws vertices in their own colours (Shaders\Color.hlsl): lines and unshaded areas. Call
    ''' Initialize before Render, and Shuddown or Dispose to release the shaders.
    ''' </summary>
    Public Class ColorShader
        Implements IDisposable

#Region " Structures "

        ''' <summary>
        ''' The vertex of Lines and UnShaddedAreas, as the POSITION and COLOR inputs read it.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure Vertex
            Public position As Vector3
            Public color As Vector4
        End Structure

#End Region 'Structures

#Region " Fields "

        Private m_VertexShader As VertexShader
        Private m_PixelShader As PixelShader
        Private m_Layout As InputLayout
        Private m_MatrixBuffer As SharpDX.Direct3D11.Buffer

#End Region 'Fields

#Region " Methods "

        ''' <summary>
        ''' Returns False, without a message, when Shaders\Color.hlsl does not compile.
        ''' </summary>
        Public Function Initialize(ByVal device As Device, ByVal windowHandle As IntPtr) As Boolean
            Try
                Dim inputElements As InputElement() = {VertexElement("POSITION", Format.R32G32B32_Float),
                                                       VertexElement("COLOR", Format.R32G32B32A32_Float)}
                CompileShaders(device, SystemConfiguration.ShadersFilePath & "Color.hlsl", "Color", inputElements, m_VertexShader, m_PixelShader, m_Layout)
                m_MatrixBuffer = CreateConstantBuffer(device, Utilities.SizeOf(Of MatrixBuffer)())
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Draws indexCount indices of the buffers bound by the caller.
        ''' </summary>
        Public Function Render(ByVal deviceContext As DeviceContext, ByVal indexCount As Integer, ByVal worldMatrix As Matrix, ByVal viewMatrix As Matrix, ByVal projectionMatrix As Matrix) As Boolean
            WriteConstantBuffer(deviceContext, m_MatrixBuffer, New MatrixBuffer(worldMatrix, viewMatrix, projectionMatrix))
            deviceContext.VertexShader.SetConstantBuffer(0, m_MatrixBuffer)
            deviceContext.InputAssembler.InputLayout = m_Layout
            deviceContext.VertexShader.Set(m_VertexShader)
            deviceContext.PixelShader.Set(m_PixelShader)
            deviceContext.DrawIndexed(indexCount, 0, 0)
            Return True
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
