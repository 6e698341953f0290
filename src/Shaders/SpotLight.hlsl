// Spot light shader: draws textured geometry lit by a cone-shaped spot light plus ambient.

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
    float3 lightPosition;
    float lightPadding;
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
    float3 worldPosition : TEXCOORD2;
};

PixelInputType SpotLightVertexShader(VertexInputType input)
{
    PixelInputType output;
    input.position.w = 1.0f;
    float4 worldPosition = mul(input.position, worldMatrix);
    output.position = mul(worldPosition, viewMatrix);
    output.position = mul(output.position, projectionMatrix);
    output.tex = input.tex;
    output.normal = normalize(mul(input.normal, (float3x3)worldMatrix));
    output.viewDirection = normalize(cameraPosition.xyz - worldPosition.xyz);
    output.worldPosition = worldPosition.xyz;
    return output;
}

float4 SpotLightPixelShader(PixelInputType input) : SV_TARGET
{
    float4 textureColor = shaderTexture.Sample(SampleType, input.tex);
    float3 normal = normalize(input.normal);
    float3 toPixel = normalize(input.worldPosition - lightPosition);
    float3 spotDirection = normalize(lightDirection);

    // Fixed cone: full light inside 10 degrees, none outside 25 degrees.
    float cone = smoothstep(0.9063f, 0.9848f, dot(spotDirection, toPixel));
    float4 color = ambientColor;
    float4 specular = float4(0.0f, 0.0f, 0.0f, 0.0f);
    float lightIntensity = saturate(dot(normal, -toPixel)) * cone;
    if (lightIntensity > 0.0f)
    {
        color += diffuseColor * lightIntensity;
        float3 halfway = normalize(normalize(input.viewDirection) - toPixel);
        specular = specularColor * pow(saturate(dot(normal, halfway)), specularPower) * cone;
    }
    color = saturate(color) * textureColor;
    return saturate(color + specular);
}
