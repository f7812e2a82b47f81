// 2D math helpers.
cr.m2 = {
  lerp: function (a, b, t) { return a + (b - a) * t; },
  clamp: function (v, lo, hi) { return v < lo ? lo : v > hi ? hi : v; },
  ease: function (t) { return t * t * (3 - 2 * t); },
  // 1D cubic Bezier through the four values p0..p3.
  bez4: function (p0, p1, p2, p3, t) {
    var u = 1 - t;
    return u * u * u * p0 + 3 * u * u * t * p1 + 3 * u * t * t * p2 + t * t * t * p3;
  },
  // The shortest turn for an angle difference, in -180..180 degrees.
  turn: function (a) {
    a %= 360;
    return a > 180 ? a - 360 : a < -180 ? a + 360 : a;
  },
  // Rotates point p about the origin by deg degrees (clockwise on screen).
  rot: function (p, deg) {
    var r = deg * Math.PI / 180, c = Math.cos(r), s = Math.sin(r);
    return { x: p.x * c - p.y * s, y: p.x * s + p.y * c };
  }
};
