// The side bar: zoom in and out, turn right and left, animated from the current view.
cr.bnd.sb = {
  init: function () {
    var z = function (k, dr) {
      return function () {
        var f = cr.vt.get();
        f.s = cr.m2.clamp(f.s * k, 0.004, 250);
        f.r += dr;
        cr.frms.held = false;
        cr.za.go(f, 400);
      };
    };
    cr.ev.btn('bplus', z(1.25, 0));
    cr.ev.btn('bminus', z(0.8, 0));
    cr.ev.btn('brr', z(1, 15));
    cr.ev.btn('brl', z(1, -15));
  }
};
