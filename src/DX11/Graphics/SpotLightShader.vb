Namespace DX11.Graphics
    ''' <summary>
    ''' Draws a texture lit by a spot light (Shaders\SpotLight.hlsl): the light shines from the
    ''' camera position along the light direction and fades outside a cone. Graphics draws the
    ''' models with it. Initialize, Render, Shuddown and Dispose are those of LightShader.
    ''' </summary>
    Public Class SpotLightShader
        Inherits LightShader

        Protected Overrides ReadOnly Property ShaderName() As String
            Get
                Return "SpotLight"
            End Get
        End Property

    End Class
End Namespace
