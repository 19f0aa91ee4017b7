// Planet shader: a diffuse map lit by one directional light, with the normal map for relief
// and the specular map for water.
float4x4 matWVP;
float4x4 matWorld;
float4x4 matWorldIT;
float4x4 matViewInv;
float4 vLightPos;
float GlowAmount;
texture txDiffuse;
texture txBump;
texture txSpec;

sampler2D sDiffuse = sampler_state { Texture = <txDiffuse>; MinFilter = Linear; MagFilter = Linear; MipFilter = Linear; };
sampler2D sBump = sampler_state { Texture = <txBump>; MinFilter = Linear; MagFilter = Linear; MipFilter = Linear; };
sampler2D sSpec = sampler_state { Texture = <txSpec>; MinFilter = Linear; MagFilter = Linear; MipFilter = Linear; };

struct VS_OUT
{
    float4 Pos : POSITION;
    float2 Tex : TEXCOORD0;
    float3 Normal : TEXCOORD1;
    float3 View : TEXCOORD2;
};

VS_OUT PlanetVS(float4 inPos : POSITION, float3 inNormal : NORMAL, float2 inTex : TEXCOORD0)
{
    VS_OUT o;
    o.Pos = mul(inPos, matWVP);
    o.Tex = inTex;
    o.Normal = mul(inNormal, (float3x3)matWorldIT);
    o.View = matViewInv[3].xyz - mul(inPos, matWorld).xyz;
    return o;
}

float4 PlanetPS(VS_OUT i) : COLOR
{
    float3 n = normalize(i.Normal + (tex2D(sBump, i.Tex).xyz * 2 - 1) * 0.5);
    float3 l = normalize(-vLightPos.xyz);
    float3 h = normalize(l + normalize(i.View));
    float s = pow(saturate(dot(n, h)), 30) * tex2D(sSpec, i.Tex).r;
    return float4(tex2D(sDiffuse, i.Tex).rgb * (saturate(dot(n, l)) + 0.05) + s, 1);
}

technique PlanetShader
{
    pass P0
    {
        VertexShader = compile vs_2_0 PlanetVS();
        PixelShader = compile ps_2_0 PlanetPS();
    }
}
