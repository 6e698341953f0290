#Region " Usings "

Imports System.Runtime.InteropServices
Imports SharpDX
Imports SharpDX.D3DCompiler
Imports SharpDX.Direct3D11

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' The world, view and projection matrices as the vertex shaders read them (cbuffer
    ''' MatrixBuffer). HLSL reads the matrices column by column, so New stores them transposed.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure MatrixBuffer
        Public world As Matrix
        Public view As Matrix
        Public projection As Matrix

        Public Sub New(ByVal worldMatrix As Matrix, ByVal viewMatrix As Matrix, ByVal projectionMatrix As Matrix)
            world = Matrix.Transpose(worldMatrix)
            view = Matrix.Transpose(viewMatrix)
            projection = Matrix.Transpose(projectionMatrix)
        End Sub
    End Structure

    ''' <summary>
    ''' The steps every shader class takes: compiling its HLSL file, making constant buffers and
    ''' samplers, writing a constant buffer before a draw, and releasing what it made.
    ''' </summary>
    Friend Module ShaderHelper

        ''' <summary>
        ''' Compiles the entry points [name]VertexShader and [name]PixelShader of one HLSL file and
        ''' makes the two shaders and the input layout. A missing file, a missing entry point or a
        ''' compile error throws; the shader classes turn that into False.
        ''' </summary>
        Friend Sub CompileShaders(ByVal device As Device, ByVal shaderFileName As String, ByVal name As String, ByVal inputElements As InputElement(),
                                  ByRef vertex As VertexShader, ByRef pixel As PixelShader, ByRef layout As InputLayout)
            Using vertexShaderByteCode As ShaderBytecode = ShaderBytecode.CompileFromFile(shaderFileName, name & "VertexShader", "vs_4_0", ShaderFlags.None, EffectFlags.None)
                Using pixelShaderByteCode As ShaderBytecode = ShaderBytecode.CompileFromFile(shaderFileName, name & "PixelShader", "ps_4_0", ShaderFlags.None, EffectFlags.None)
                    vertex = New VertexShader(device, vertexShaderByteCode)
                    pixel = New PixelShader(device, pixelShaderByteCode)
                    layout = New InputLayout(device, ShaderSignature.GetInputSignature(vertexShaderByteCode), inputElements)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' One per-vertex element of slot 0, placed after the element before it.
        ''' </summary>
        Friend Function VertexElement(ByVal semanticName As String, ByVal format As SharpDX.DXGI.Format) As InputElement
            Return New InputElement(semanticName, 0, format, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)
        End Function

        ''' <summary>
        ''' A dynamic constant buffer that the CPU rewrites before each draw. HLSL needs its size to
        ''' be a multiple of 16 bytes.
        ''' </summary>
        Friend Function CreateConstantBuffer(ByVal device As Device, ByVal sizeInBytes As Integer) As SharpDX.Direct3D11.Buffer
            Dim bufferDesc As New BufferDescription()
            bufferDesc.Usage = ResourceUsage.Dynamic
            bufferDesc.SizeInBytes = sizeInBytes
            bufferDesc.BindFlags = BindFlags.ConstantBuffer
            bufferDesc.CpuAccessFlags = CpuAccessFlags.Write
            bufferDesc.OptionFlags = ResourceOptionFlags.None
            bufferDesc.StructureByteStride = 0
            Return New SharpDX.Direct3D11.Buffer(device, bufferDesc)
        End Function

        Friend Sub WriteConstantBuffer(Of T As Structure)(ByVal deviceContext As DeviceContext, ByVal buffer As SharpDX.Direct3D11.Buffer, ByVal data As T)
            Dim mappedResource As DataStream = Nothing
            deviceContext.MapSubresource(buffer, MapMode.WriteDiscard, MapFlags.None, mappedResource)
            mappedResource.Write(data)
            deviceContext.UnmapSubresource(buffer, 0)
        End Sub

        Friend Function CreateSampler(ByVal device As Device, ByVal addressMode As TextureAddressMode) As SamplerState
            Dim samplerDesc As New SamplerStateDescription()
            samplerDesc.Filter = Filter.MinMagMipLinear
            samplerDesc.AddressU = addressMode
            samplerDesc.AddressV = addressMode
            samplerDesc.AddressW = addressMode
            samplerDesc.MipLodBias = 0.0F
            samplerDesc.MaximumAnisotropy = 1
            samplerDesc.ComparisonFunction = Comparison.Always
            samplerDesc.BorderColor = New Color4(0.0F, 0.0F, 0.0F, 0.0F)
            samplerDesc.MinimumLod = 0.0F
            samplerDesc.MaximumLod = Single.MaxValue
            Return New SamplerState(device, samplerDesc)
        End Function

        ''' <summary>
        ''' Disposes the object and clears the reference, so a second release skips it.
        ''' </summary>
        Friend Sub Release(Of T As {Class, IDisposable})(ByRef item As T)
            If item IsNot Nothing Then
                item.Dispose()
                item = Nothing
            End If
        End Sub

    End Module
End Namespace
