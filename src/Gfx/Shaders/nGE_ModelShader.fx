// Model shader: diffuse, normal and specular maps lit by one directional light, plus the
// space box (stars with a nebula layer).
float4x4 matWVP;
float4x4 matWorld;
float4x4 matWorldIT;
float4x4 matViewInv;
float4 vLightPos;
float GlowAmount;
float Bumpy = 1.0;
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

VS_OUT ModelVS(float4 inPos : POSITION, float3 inNormal : NORMAL, float2 inTex : TEXCOORD0)
{
    VS_OUT o;
    o.Pos = mul(inPos, matWVP);
    o.Tex = inTex;
    o.Normal = mul(inNormal, (float3x3)matWorldIT);
    o.View = matViewInv[3].xyz - mul(inPos, matWorld).xyz;
    return o;
}

float4 ModelPS(VS_OUT i) : COLOR
{
    float3 n = normalize(i.Normal + Bumpy * (tex2D(sBump, i.Tex).xyz * 2 - 1));
    float3 l = normalize(-vLightPos.xyz);
    float3 h = normalize(l + normalize(i.View));
    float4 c = tex2D(sDiffuse, i.Tex);
    float s = pow(saturate(dot(n, h)), 20) * tex2D(sSpec, i.Tex).r;
    return float4(c.rgb * (saturate(dot(n, l)) + 0.1) + s + c.rgb * (1 - c.a) * GlowAmount / 100, 1);
}

float4 BoxPS(VS_OUT i) : COLOR
{
    return float4(tex2D(sDiffuse, i.Tex).rgb + tex2D(sBump, i.Tex).rgb * tex2D(sSpec, i.Tex).rgb, 1);
}

technique ModelShader
{
    pass P0
    {
        VertexShader = compile vs_2_0 ModelVS();
        PixelShader = compile ps_2_0 ModelPS();
    }
}

technique BoxShader
{
    pass P0
    {
        ZWriteEnable = false;
        CullMode = None;
        VertexShader = compile vs_2_0 ModelVS();
        PixelShader = compile ps_2_0 BoxPS();
    }
}
