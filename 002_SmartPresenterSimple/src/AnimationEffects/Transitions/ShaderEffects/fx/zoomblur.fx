// ZoomBlurEffect (ZoomBlurEffect.vb). Build: fxc /T ps_2_0 /E main /Fo ..\ps\zoomblur.ps zoomblur.fx
// s0 input: outgoing frame (premultiplied). c0 progress 0..1. c1 center (0..1 coordinates).
// The radial blur towards the center grows with progress while the frame fades out.
sampler2D input : register(s0);
float progress : register(c0);
float2 center : register(c1);

float4 main(float2 uv : TEXCOORD) : COLOR
{
    float2 d = uv - center;
    float strength = progress * 0.5;
    float4 c = 0;
    for (int i = 0; i < 12; i++)
        c += tex2D(input, center + d * (1 - strength * i / 11.0));
    return c / 12 * (1 - progress);
}
