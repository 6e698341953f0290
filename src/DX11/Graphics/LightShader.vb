#Region " Usings "

Imports System.Runtime.InteropServices
Imports SharpDX
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI
Imports ZENLELIX.ZenvoTia.DX11.System

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' Draws a texture lit by a directional light with ambient, diffuse and specular colours
    ''' (Shaders\Light.hlsl): points and the floor. Call Initialize before Render, and Shuddown or
    ''' Dispose to release the shaders.
    ''' </summary>
    Public Class LightShader
        Implements IDisposable

#Region " Structures "

        ''' <summary>
        ''' The vertex of Model and Points, as the POSITION, TEXCOORD and NORMAL inputs read it.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure Vertex
            ''' <summary>
            ''' The fields add up to a 32-byte stride, which Model.Render also uses for its vertex
            ''' buffer. Their order follows the POSITION, TEXCOORD, NORMAL list in Initialize.
            ''' </summary>
            Public position As Vector3
            Public texture As Vector2
            Public normal As Vector3
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Private Structure CameraBuffer
            ''' <summary>
            ''' The float of padding makes the structure 16 bytes, because a Direct3D constant
            ''' buffer must be a multiple of 16 bytes.
            ''' </summary>
            Public cameraPosition As Vector3
            Public padding As Single
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Private Structure LightBuffer
            Public ambientColor As Vector4
            Public diffuseColor As Vector4
            ''' <summary>
            ''' The 12-byte direction and the 4-byte specular power share one 16-byte register, as
            ''' HLSL packs a float3 followed by a float. With the fields in this order the structure
            ''' is 80 bytes, a multiple of 16.
            ''' </summary>
            Public lightDirection As Vector3
            Public specularPower As Single
            Public specularColor As Vector4
            ' Read by the spot light shader only; Light.hlsl's buffer ends before it.
            Public lightPosition As Vector3
            Public padding As Single
        End Structure

#End Region 'Structures

#Region " Fields "

        Private m_VertexShader As VertexShader
        Private m_PixelShader As PixelShader
        Private m_Layout As InputLayout
        Private m_SamplerState As SamplerState
        Private m_MatrixBuffer As SharpDX.Direct3D11.Buffer
        Private m_CameraBuffer As SharpDX.Direct3D11.Buffer
        Private m_LightBuffer As SharpDX.Direct3D11.Buffer

#End Region 'Fields

#Region " Methods "

        ''' <summary>
        ''' The HLSL file under ShadersFilePath and the prefix of its entry points.
        ''' </summary>
        Protected Overridable ReadOnly Property ShaderName() As String
            Get
                ' CompileShaders receives this name both as the file name and as the entry point
                ' prefix. A derived shader overrides it to compile another file with the same
                ' inputs and buffers.
                Return "Light"
            End Get
        End Property

        Public Function Initialize(ByVal device As Device, ByVal windowHandle As IntPtr) As Boolean
            ' Any exception ends the setup with False. Resources created before the failure stay
            ' in their fields until Shuddown.
            Try
                Dim inputElements As InputElement() = {VertexElement("POSITION", Format.R32G32B32_Float),
                                                       VertexElement("TEXCOORD", Format.R32G32_Float),
                                                       VertexElement("NORMAL", Format.R32G32B32_Float)}
                CompileShaders(device, SystemConfiguration.ShadersFilePath & ShaderName & ".hlsl", ShaderName, inputElements, m_VertexShader, m_PixelShader, m_Layout)
                ' Wrap addressing repeats the texture, so a coordinate of 1.5 samples the same
                ' texel as 0.5.
                m_SamplerState = CreateSampler(device, TextureAddressMode.Wrap)
                m_MatrixBuffer = CreateConstantBuffer(device, Utilities.SizeOf(Of MatrixBuffer)())
                m_CameraBuffer = CreateConstantBuffer(device, Utilities.SizeOf(Of CameraBuffer)())
                m_LightBuffer = CreateConstantBuffer(device, Utilities.SizeOf(Of LightBuffer)())
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The caller must bind the vertex and index buffers, for example with Model.Render, before
        ''' calling this. The method always returns True.
        ''' </summary>
        Public Function Render(ByVal deviceContext As DeviceContext, ByVal indexCount As Integer, ByVal worldMatrix As Matrix, ByVal viewMatrix As Matrix, ByVal projectionMatrix As Matrix,
                               ByVal texture As ShaderResourceView, ByVal lightDirection As Vector3, ByVal ambientColor As Vector4, ByVal diffuseColor As Vector4,
                               ByVal cameraPosition As Vector3, ByVal specularColor As Vector4, ByVal specularPower As Single) As Boolean
            Dim camera As New CameraBuffer()
            camera.cameraPosition = cameraPosition
            Dim light As New LightBuffer()
            light.ambientColor = ambientColor
            light.diffuseColor = diffuseColor
            light.lightDirection = lightDirection
            light.specularPower = specularPower
            light.specularColor = specularColor
            ' The light position is taken from the camera, so a shader that reads it puts the
            ' light at the eye.
            light.lightPosition = cameraPosition

            WriteConstantBuffer(deviceContext, m_MatrixBuffer, New MatrixBuffer(worldMatrix, viewMatrix, projectionMatrix))
            WriteConstantBuffer(deviceContext, m_CameraBuffer, camera)
            WriteConstantBuffer(deviceContext, m_LightBuffer, light)
            ' These slots, vertex b0 and b1 and pixel b0, t0 and s0, must match the registers that
            ' the compiled shader declares, or it reads the wrong data.
            deviceContext.VertexShader.SetConstantBuffer(0, m_MatrixBuffer)
            deviceContext.VertexShader.SetConstantBuffer(1, m_CameraBuffer)
            deviceContext.PixelShader.SetConstantBuffer(0, m_LightBuffer)
            deviceContext.PixelShader.SetShaderResource(0, texture)

            deviceContext.InputAssembler.InputLayout = m_Layout
            deviceContext.VertexShader.Set(m_VertexShader)
            deviceContext.PixelShader.Set(m_PixelShader)
            deviceContext.PixelShader.SetSampler(0, m_SamplerState)
            deviceContext.DrawIndexed(indexCount, 0, 0)
            Return True
        End Function

        ''' <summary>
        ''' Resources are released in the reverse order of their creation in Initialize.
        ''' </summary>
        Public Sub Shuddown()
            Release(m_LightBuffer)
            Release(m_CameraBuffer)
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
