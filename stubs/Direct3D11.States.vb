' Stand-in for SharpDX's SharpDX.Direct3D11 namespace: render states, shaders and input layouts.
' Direct3D is the renderer and the device, which these Linux machines lack; this file is written
' from the project's callers, and only what they call is here. Only the rasterizer state keeps its
' description, which the project reads back.

Namespace SharpDX.Direct3D11

#Region " Enums "

    Public Enum DepthWriteMask
        All = 1
    End Enum

    Public Enum Comparison
        Less = 2
        Always = 8
    End Enum

    Public Enum StencilOperation
        Keep = 1
        Increment = 7
        Decrement = 8
    End Enum

    Public Enum CullMode
        Back = 3
    End Enum

    Public Enum FillMode
        Solid = 3
    End Enum

    Public Enum BlendOption
        Zero = 1
        One = 2
        SourceAlpha = 5
        InverseSourceAlpha = 6
    End Enum

    Public Enum BlendOperation
        Add = 1
    End Enum

    <Flags()>
    Public Enum ColorWriteMaskFlags
        All = 15
    End Enum

    Public Enum Filter
        MinMagMipLinear = &H15
    End Enum

    Public Enum TextureAddressMode
        Wrap = 1
        Clamp = 3
    End Enum

    Public Enum InputClassification
        PerVertexData = 0
    End Enum

#End Region 'Enums

#Region " Descriptions "

    Public Structure DepthStencilOperationDescription
        Public FailOperation As StencilOperation
        Public DepthFailOperation As StencilOperation
        Public PassOperation As StencilOperation
        Public Comparison As Comparison
    End Structure

    Public Structure DepthStencilStateDescription
        Public IsDepthEnabled As Boolean
        Public DepthWriteMask As DepthWriteMask
        Public DepthComparison As Comparison
        Public IsStencilEnabled As Boolean
        Public StencilReadMask As Byte
        Public StencilWriteMask As Byte
        Public FrontFace As DepthStencilOperationDescription
        Public BackFace As DepthStencilOperationDescription
    End Structure

    Public Structure RasterizerStateDescription
        Public IsAntialiasedLineEnabled As Boolean
        Public CullMode As CullMode
        Public DepthBias As Integer
        Public DepthBiasClamp As Single
        Public IsDepthClipEnabled As Boolean
        Public FillMode As FillMode
        Public IsFrontCounterClockwise As Boolean
        Public IsMultisampleEnabled As Boolean
        Public IsScissorEnabled As Boolean
        Public SlopeScaledDepthBias As Single
    End Structure

    Public Structure RenderTargetBlendDescription
        Public IsBlendEnabled As Boolean
        Public SourceBlend As BlendOption
        Public DestinationBlend As BlendOption
        Public BlendOperation As BlendOperation
        Public SourceAlphaBlend As BlendOption
        Public DestinationAlphaBlend As BlendOption
        Public AlphaBlendOperation As BlendOperation
        Public RenderTargetWriteMask As ColorWriteMaskFlags
    End Structure

    ''' <summary>A class, so that New gives the eight RenderTarget entries ready to fill.</summary>
    Public Class BlendStateDescription
        Public AlphaToCoverageEnable As Boolean
        Public IndependentBlendEnable As Boolean
        Public RenderTarget() As RenderTargetBlendDescription

        Public Sub New()
            RenderTarget = New RenderTargetBlendDescription(7) {}
        End Sub
    End Class

    Public Structure SamplerStateDescription
        Public Filter As Filter
        Public AddressU As TextureAddressMode
        Public AddressV As TextureAddressMode
        Public AddressW As TextureAddressMode
        Public MipLodBias As Single
        Public MaximumAnisotropy As Integer
        Public ComparisonFunction As Comparison
        Public BorderColor As SharpDX.Color4
        Public MinimumLod As Single
        Public MaximumLod As Single
    End Structure

    Public Structure InputElement
        Public Const AppendAligned As Integer = -1

        ''' <summary>The input layout reads no element back, so the element keeps nothing.</summary>
        Public Sub New(ByVal semanticName As String, ByVal semanticIndex As Integer, ByVal format As SharpDX.DXGI.Format,
                       ByVal alignedByteOffset As Integer, ByVal slot As Integer,
                       ByVal classification As InputClassification, ByVal stepRate As Integer)
        End Sub
    End Structure

#End Region 'Descriptions

#Region " States "

    Public Class DepthStencilState
        Inherits DeviceChild

        ''' <summary>
        ''' The description is neither checked nor kept, unlike SharpDX, whose DepthStencilState
        ''' hands it back through its Description property.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal description As DepthStencilStateDescription)
        End Sub
    End Class

    Public Class RasterizerState
        Inherits DeviceChild

        Public Sub New(ByVal device As Device, ByVal description As RasterizerStateDescription)
            Me.Description = description
        End Sub

        Public ReadOnly Property Description As RasterizerStateDescription
    End Class

    Public Class BlendState
        Inherits DeviceChild

        ''' <summary>
        ''' Only a null description is refused and nothing is kept, whereas SharpDX's BlendState
        ''' returns its description through Description.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal description As BlendStateDescription)
            If description Is Nothing Then Throw New ArgumentNullException("description")
        End Sub
    End Class

    Public Class SamplerState
        Inherits DeviceChild

        ''' <summary>
        ''' The description is ignored here, while SharpDX's SamplerState gives it back through
        ''' Description.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal description As SamplerStateDescription)
        End Sub
    End Class

#End Region 'States

#Region " Shaders "

    ''' <summary>Needs bytecode compiled for a vs_ profile, as Direct3D does.</summary>
    Public Class VertexShader
        Inherits DeviceChild

        Public Sub New(ByVal device As Device, ByVal bytecode As SharpDX.D3DCompiler.ShaderBytecode)
            If bytecode Is Nothing Then Throw New ArgumentNullException("bytecode")
            If Not bytecode.Profile.StartsWith("vs_", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Not vertex shader bytecode: " & bytecode.Profile, "bytecode")
            End If
        End Sub
    End Class

    ''' <summary>Needs bytecode compiled for a ps_ profile, as Direct3D does.</summary>
    Public Class PixelShader
        Inherits DeviceChild

        Public Sub New(ByVal device As Device, ByVal bytecode As SharpDX.D3DCompiler.ShaderBytecode)
            If bytecode Is Nothing Then Throw New ArgumentNullException("bytecode")
            If Not bytecode.Profile.StartsWith("ps_", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Not pixel shader bytecode: " & bytecode.Profile, "bytecode")
            End If
        End Sub
    End Class

    ''' <summary>An empty list of elements throws ArgumentException.</summary>
    Public Class InputLayout
        Inherits DeviceChild

        Public Sub New(ByVal device As Device, ByVal signature As SharpDX.D3DCompiler.ShaderSignature, ByVal elements() As InputElement)
            If signature Is Nothing Then Throw New ArgumentNullException("signature")
            ' The elements are never matched against the signature. A layout that Direct3D
            ' rejects, because the shader needs a semantic that no element supplies, is made here
            ' without error.
            If elements Is Nothing OrElse elements.Length = 0 Then Throw New ArgumentException("An input layout needs at least one element.", "elements")
        End Sub
    End Class

#End Region 'Shaders

End Namespace
