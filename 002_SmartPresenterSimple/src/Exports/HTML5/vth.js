// View helpers: the view that shows a box, as the editor's "fit item to screen" does.
// A box is { x, y (centre on the canvas), w, h (size after scale), r (rotation) }.
cr.vth = {
  margin: 10,
  fit: function (b) {
    var m = 2 * cr.vth.margin, s = Math.min((cr.rsz.w - m) / b.w, (cr.rsz.h - m) / b.h);
    return { s: cr.m2.clamp(s || 1, 0.004, 250), r: -b.r, x: b.x, y: b.y };
  },
  // The box around every item, upright: the overview.
  all: function () {
    var l = cr.tr.all(), x0 = Infinity, y0 = Infinity, x1 = -Infinity, y1 = -Infinity;
    for (var i = 0; i < l.length; i++) {
      var c = cr.tr.corners(cr.tr(l[i]));
      for (var j = 0; j < 4; j++) {
        x0 = Math.min(x0, c[j].x); y0 = Math.min(y0, c[j].y);
        x1 = Math.max(x1, c[j].x); y1 = Math.max(y1, c[j].y);
      }
    }
    return l.length ? { x: (x0 + x1) / 2, y: (y0 + y1) / 2, w: x1 - x0, h: y1 - y0, r: 0 } : null;
  },
  // The canvas offset seen at screen offset d from the window centre under view f.
  back: function (f, d) {
    var p = cr.m2.rot(d, -f.r);
    return { x: p.x / f.s, y: p.y / f.s };
  }
};
