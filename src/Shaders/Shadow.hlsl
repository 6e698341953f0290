// Shadow shader: draws textured geometry lit by a point light, shadowed using a depth map.

cbuffer MatrixBuffer : register(b0)
{
    matrix worldMatrix;
    matrix viewMatrix;
    matrix projectionMatrix;
    matrix lightViewMatrix;
    matrix lightProjectionMatrix;
};

cbuffer LightBuffer2 : register(b1)
{
    float3 lightPosition;
    float padding;
};

cbuffer LightBuffer : register(b0)
{
    float4 ambientColor;
    float4 diffuseColor;
};

Texture2D shaderTexture : register(t0);
Texture2D depthMapTexture : register(t1);
SamplerState SampleTypeClamp : register(s0);
SamplerState SampleTypeWrap : register(s1);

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
    float4 lightViewPosition : TEXCOORD1;
    float3 lightPos : TEXCOORD2;
};

PixelInputType ShadowVertexShader(VertexInputType input)
{
    PixelInputType output;
    input.position.w = 1.0f;
    float4 worldPosition = mul(input.position, worldMatrix);
    output.position = mul(worldPosition, viewMatrix);
    output.position = mul(output.position, projectionMatrix);
    output.lightViewPosition = mul(worldPosition, lightViewMatrix);
    output.lightViewPosition = mul(output.lightViewPosition, lightProjectionMatrix);
    output.tex = input.tex;
    output.normal = normalize(mul(input.normal, (float3x3)worldMatrix));
    output.lightPos = normalize(lightPosition.xyz - worldPosition.xyz);
    return output;
}

float4 ShadowPixelShader(PixelInputType input) : SV_TARGET
{
    float bias = 0.001f;
    float4 color = ambientColor;
    float2 projectTexCoord;
    projectTexCoord.x = input.lightViewPosition.x / input.lightViewPosition.w / 2.0f + 0.5f;
    projectTexCoord.y = -input.lightViewPosition.y / input.lightViewPosition.w / 2.0f + 0.5f;
    if (saturate(projectTexCoord.x) == projectTexCoord.x && saturate(projectTexCoord.y) == projectTexCoord.y)
    {
        float depthValue = depthMapTexture.Sample(SampleTypeClamp, projectTexCoord).r;
        float lightDepthValue = input.lightViewPosition.z / input.lightViewPosition.w - bias;
        if (lightDepthValue < depthValue)
        {
            float lightIntensity = saturate(dot(normalize(input.normal), normalize(input.lightPos)));
            color += diffuseColor * lightIntensity;
        }
    }
    color = saturate(color);
    return color * shaderTexture.Sample(SampleTypeWrap, input.tex);
}
