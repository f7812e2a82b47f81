// Resize to the window: keeps the window size and fits the current frame again.
cr.rsz = {
  w: 1, h: 1,
  go: function () {
    cr.rsz.w = window.innerWidth || document.documentElement.clientWidth || 1;
    cr.rsz.h = window.innerHeight || document.documentElement.clientHeight || 1;
    if (cr.frms.held) cr.frms.go(cr.frms.i, true); else cr.vt.set(cr.vt.f);
  }
};
