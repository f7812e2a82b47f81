// Hides the ribbons (class hid on the body) after ms without mouse movement.
cr.bnd.hrt = {
  ms: 3000,
  t: 0,
  init: function () {
    cr.u.on(document, 'mousemove', cr.bnd.hrt.show);
    cr.bnd.hrt.show();
  },
  show: function () {
    var b = document.body;
    b.classList.remove('hid');
    clearTimeout(cr.bnd.hrt.t);
    cr.bnd.hrt.t = setTimeout(function () { b.classList.add('hid'); }, cr.bnd.hrt.ms);
  }
};
