// The page: ld() runs once at the end of the body, rsz() on every window resize.
cr.bnd.body = {
  ld: function () {
    var img = cr.u.$('bkg'), a = cr.u.$('bga');
    cr.imgs.ld();
    if (img) img.onload = function () { cr.bkg.upd(cr.vt.f); };
    if (a) a.loop = true;
    for (var k in cr.bnd) if (cr.bnd[k].init) cr.bnd[k].init();
    cr.frms.i = -1;
    cr.frms.held = true;
    cr.rsz.go();
  },
  rsz: function () { cr.rsz.go(); }
};
