// TiltEffect (TiltEffect.vb). Build: fxc /T ps_2_0 /E main /Fo ..\ps\tilt.ps tilt.fx
// Maps the input into the quad whose edges are given as intercepts (see TiltEffect.setProperties):
// c1 p1 = (x of left edge at y=0, y of top edge at x=0), c2 p2 = (x of right edge at y=0, y of top edge at x=1),
// c3 p3 = (x of left edge at y=1, y of bottom edge at x=0), c4 p4 = (x of right edge at y=1, y of bottom edge at x=1).
// c5 color: fill outside the quad. c6 black: 0..1, how much the image darkens as the quad narrows.
// c0 progress is unused here (the corners carry the animation).
sampler2D input : register(s0);
float progress : register(c0);
float2 p1 : register(c1);
float2 p2 : register(c2);
float2 p3 : register(c3);
float2 p4 : register(c4);
float4 color : register(c5);
float black : register(c6);

float4 main(float2 uv : TEXCOORD) : COLOR
{
    float xl = lerp(p1.x, p3.x, uv.y), xr = lerp(p2.x, p4.x, uv.y);
    float yt = lerp(p1.y, p2.y, uv.x), yb = lerp(p3.y, p4.y, uv.x);
    float w = xr - xl, h = yb - yt;
    float2 t = float2((uv.x - xl) / w, (uv.y - yt) / h);
    float4 outside = float4(color.rgb * color.a, color.a);
    if (any(saturate(t) - t) || w <= 0 || h <= 0) return outside;
    float4 c = tex2D(input, t);
    c.rgb *= lerp(1, saturate(w * h), black);
    return c;
}
