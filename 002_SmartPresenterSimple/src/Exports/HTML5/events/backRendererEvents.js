// The slide area: a click goes to the next frame, right click to the previous one, a drag pans
// and the wheel zooms about the pointer.
cr.bnd.br = {
  init: function () {
    var bk = cr.u.$('bk'), free = function (f) { cr.frms.held = false; cr.za.stop(); cr.vt.set(f); };
    cr.u.on(bk, 'click', function (e) {
      if (e.detail < 2) cr.frms.was = cr.frms.i;
      if (e.button || e.detail > 1 || cr.cap.moved || cr.ev.ui(e.target)) return;
      cr.frms.nxt();
    });
    cr.u.on(bk, 'contextmenu', function (e) {
      if (cr.ev.ui(e.target)) return;
      e.preventDefault();
      cr.frms.prv();
    });
    cr.u.on(bk, 'mousedown', function (e) {
      if (e.button || cr.ev.ui(e.target)) return;
      e.preventDefault(); // no browser drag of the background image or selection of text
      cr.cap.start(e, function (dx, dy) {
        var f = cr.vt.get(), p = cr.vth.back(f, { x: dx, y: dy });
        f.x -= p.x; f.y -= p.y;
        free(f);
      });
    });
    cr.u.on(bk, 'wheel', function (e) {
      if (cr.ev.ui(e.target)) return;
      e.preventDefault();
      var f = cr.vt.get(), s = cr.m2.clamp(f.s * (e.deltaY < 0 ? 1.1 : 1 / 1.1), 0.004, 250),
        d = { x: e.clientX - cr.rsz.w / 2, y: e.clientY - cr.rsz.h / 2 },
        a = cr.vth.back(f, d), b = cr.vth.back({ s: s, r: f.r }, d);
      f.x += a.x - b.x; f.y += a.y - b.y; f.s = s;
      free(f);
    }, { passive: false });
  }
};
