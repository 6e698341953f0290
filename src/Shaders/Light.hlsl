// Light shader: draws textured geometry lit by a directional light (ambient + diffuse + specular).

cbuffer MatrixBuffer : register(b0)
{
    matrix worldMatrix;
    matrix viewMatrix;
    matrix projectionMatrix;
};

cbuffer CameraBuffer : register(b1)
{
    float3 cameraPosition;
    float padding;
};

cbuffer LightBuffer : register(b0)
{
    float4 ambientColor;
    float4 diffuseColor;
    float3 lightDirection;
    float specularPower;
    float4 specularColor;
};

Texture2D shaderTexture : register(t0);
SamplerState SampleType : register(s0);

struct VertexInputType
{
    float4 position : POSITION;
    float2 tex : TEXCOORD0;
    float3 normal : NORMAL;
};

struct PixelInputType
{
    float4 position : SV_POSITION;
    float2 tex : TEXCOORD0;
    float3 normal : NORMAL;
    float3 viewDirection : TEXCOORD1;
};

PixelInputType LightVertexShader(VertexInputType input)
{
    PixelInputType output;
    input.position.w = 1.0f;
    float4 worldPosition = mul(input.position, worldMatrix);
    output.position = mul(worldPosition, viewMatrix);
    output.position = mul(output.position, projectionMatrix);
    output.tex = input.tex;
    output.normal = normalize(mul(input.normal, (float3x3)worldMatrix));
    output.viewDirection = normalize(cameraPosition.xyz - worldPosition.xyz);
    return output;
}

float4 LightPixelShader(PixelInputType input) : SV_TARGET
{
    float4 textureColor = shaderTexture.Sample(SampleType, input.tex);
    float3 normal = normalize(input.normal);
    float4 color = ambientColor;
    float4 specular = float4(0.0f, 0.0f, 0.0f, 0.0f);
    float lightIntensity = saturate(dot(normal, -lightDirection));
    if (lightIntensity > 0.0f)
    {
        color += diffuseColor * lightIntensity;
        float3 reflection = normalize(2.0f * lightIntensity * normal + lightDirection);
        specular = specularColor * pow(saturate(dot(reflection, normalize(input.viewDirection))), specularPower);
    }
    color = saturate(color) * textureColor;
    return saturate(color + specular);
}
