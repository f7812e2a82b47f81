// The animated move between two views: scale goes in log steps, rotation takes the shortest turn,
// and when the views are far apart the view zooms out midway so both stay in sight.
cr.za = {
  ms: 1200,
  t: null,
  stop: function () { if (cr.za.t) cr.za.t.stop(); },
  go: function (to, ms) {
    cr.za.stop();
    var m2 = cr.m2, from = cr.vt.get(), dr = m2.turn(to.r - from.r),
      d = Math.sqrt((to.x - from.x) * (to.x - from.x) + (to.y - from.y) * (to.y - from.y)),
      l0 = Math.log(from.s), l1 = Math.log(to.s),
      dip = d > 0 ? Math.max(0, Math.min(l0, l1) - Math.log(Math.min(cr.rsz.w, cr.rsz.h) / d)) : 0;
    cr.za.t = new cr.Timer(ms == null ? cr.za.ms : ms, function (p) {
      var e = m2.ease(p);
      cr.vt.set(p < 1 ? {
        s: Math.exp(m2.lerp(l0, l1, e) - dip * 4 * e * (1 - e)),
        r: from.r + dr * e, x: m2.lerp(from.x, to.x, e), y: m2.lerp(from.y, to.y, e)
      } : to);
    }).start();
  }
};
