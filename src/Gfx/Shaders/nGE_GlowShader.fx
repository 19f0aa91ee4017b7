// Glow shader: the diffuse map's glowing parts, scaled by the power level.
float4x4 matWVP;
float GlowAmount;
texture txDiffuse;

sampler2D sDiffuse = sampler_state { Texture = <txDiffuse>; MinFilter = Linear; MagFilter = Linear; };

struct VS_OUT
{
    float4 Pos : POSITION;
    float2 Tex : TEXCOORD0;
};

VS_OUT GlowVS(float4 inPos : POSITION, float2 inTex : TEXCOORD0)
{
    VS_OUT o;
    o.Pos = mul(inPos, matWVP);
    o.Tex = inTex;
    return o;
}

float4 GlowPS(VS_OUT i) : COLOR
{
    float4 c = tex2D(sDiffuse, i.Tex);
    return float4(c.rgb * (1 - c.a) * GlowAmount / 100, 1);
}

technique GlowShader
{
    pass P0
    {
        AlphaBlendEnable = true;
        SrcBlend = One;
        DestBlend = One;
        VertexShader = compile vs_2_0 GlowVS();
        PixelShader = compile ps_2_0 GlowPS();
    }
}
