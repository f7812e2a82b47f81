// The frames: the page pushes, in order, the item index (id pelemN) of each transition's target.
// Index i -1 is the overview of all items. held is true while the view rests on frame i. was is
// i before the last single click on the slide, which a double click on an item goes back to.
cr.frms = {
  all: [],
  i: -1,
  was: -1,
  held: true,
  el: function (k) { return k >= 0 && k < cr.frms.all.length ? cr.u.$('pelem' + cr.frms.all[k]) : null; },
  view: function (k) {
    var el = cr.frms.el(k), b = k < 0 ? cr.vth.all() : el && cr.tr(el);
    return b ? cr.vth.fit(b) : null;
  },
  go: function (k, now) {
    var f = cr.frms.view(k);
    if (!f) return false;
    cr.frms.i = k;
    cr.frms.held = true;
    if (now) { cr.za.stop(); cr.vt.set(f); } else cr.za.go(f);
    return true;
  },
  // Targets with no element in the page are skipped.
  nxt: function () {
    for (var k = cr.frms.i + 1; k < cr.frms.all.length; k++) if (cr.frms.el(k)) return cr.frms.go(k);
    return false;
  },
  prv: function () {
    for (var k = cr.frms.i - 1; k >= 0; k--) if (cr.frms.el(k)) return cr.frms.go(k);
    return cr.frms.i >= 0 ? cr.frms.go(-1) : false;
  }
};
