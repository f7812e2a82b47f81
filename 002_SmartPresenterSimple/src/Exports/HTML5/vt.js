// The view over the canvas: canvas point (x, y) is shown at the window centre, scaled by s and
// turned by r degrees. #rr sits at the window centre (class cntr), so its transform is
// rotate(r) scale(s) translate(-x, -y), the editor's scale, rotate, translate order.
cr.vt = {
  f: { s: 1, r: 0, x: 0, y: 0 },
  m: function (f) { return new cr.Matrix().rotate(f.r).scale(f.s).translate(-f.x, -f.y); },
  get: function () {
    var f = cr.vt.f;
    return { s: f.s, r: f.r, x: f.x, y: f.y };
  },
  set: function (f) {
    cr.vt.f = f;
    var rr = cr.u.$('rr');
    if (rr) rr.style.transform = cr.vt.m(f).css();
    cr.bkg.upd(f);
  }
};
