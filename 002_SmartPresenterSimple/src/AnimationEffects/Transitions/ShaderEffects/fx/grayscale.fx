// GrayScaleEffect (ShaderTransitions.vb). Build: fxc /T ps_2_0 /E main /Fo ..\ps\grayscale.ps grayscale.fx
// s0 input: snapshot of the outgoing frame (premultiplied). c0 progress 0..1.
// First half: the colours fade to gray; second half: the gray image fades out.
sampler2D input : register(s0);
float progress : register(c0);

float4 main(float2 uv : TEXCOORD) : COLOR
{
    float4 c = tex2D(input, uv);
    float gray = dot(c.rgb, float3(0.299, 0.587, 0.114));
    c.rgb = lerp(c.rgb, gray.xxx, saturate(progress * 2));
    return c * saturate(2 - progress * 2);
}
