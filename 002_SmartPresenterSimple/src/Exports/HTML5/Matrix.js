// A 2D affine matrix laid out as CSS matrix(a,b,c,d,e,f): x' = a*x + c*y + e, y' = b*x + d*y + f.
// translate/rotate/scale return a new matrix with that step applied before this one (CSS order).
cr.Matrix = function (a, b, c, d, e, f) {
  this.m = arguments.length ? [a, b, c, d, e, f] : [1, 0, 0, 1, 0, 0];
};
cr.Matrix.prototype = {
  mul: function (o) {
    var a = this.m, b = o.m;
    return new cr.Matrix(a[0] * b[0] + a[2] * b[1], a[1] * b[0] + a[3] * b[1],
      a[0] * b[2] + a[2] * b[3], a[1] * b[2] + a[3] * b[3],
      a[0] * b[4] + a[2] * b[5] + a[4], a[1] * b[4] + a[3] * b[5] + a[5]);
  },
  translate: function (x, y) { return this.mul(new cr.Matrix(1, 0, 0, 1, x, y)); },
  rotate: function (deg) {
    var r = deg * Math.PI / 180, c = Math.cos(r), s = Math.sin(r);
    return this.mul(new cr.Matrix(c, s, -s, c, 0, 0));
  },
  scale: function (x, y) { return this.mul(new cr.Matrix(x, 0, 0, y == null ? x : y, 0, 0)); },
  apply: function (p) {
    var m = this.m;
    return { x: m[0] * p.x + m[2] * p.y + m[4], y: m[1] * p.x + m[3] * p.y + m[5] };
  },
  css: function () { return 'matrix(' + this.m.join(',') + ')'; }
};
