// NoiseEffect (ShaderTransitions.vb). Build: fxc /T ps_2_0 /E main /Fo ..\ps\noise.ps noise.fx
// s0 input: outgoing frame (premultiplied). s1 Tex: gray noise texture (input/noise.png).
// c0 progress: 1 = frame fully shown, 0 = fully dissolved. c1 extent: softness of the dissolve edge.
sampler2D input : register(s0);
sampler2D tex : register(s1);
float progress : register(c0);
float extent : register(c1);

float4 main(float2 uv : TEXCOORD) : COLOR
{
    float e = max(extent, 0.001);
    float n = tex2D(tex, uv).r;
    return tex2D(input, uv) * saturate((progress * (1 + e) - n) / e);
}
