// Keys for the whole page; while a video is open, Escape closes it and other keys go to it.
// The first key or mouse press anywhere also starts the back sound if autoplay was blocked.
cr.bnd.doc = {
  init: function () {
    cr.u.on(document, 'mousedown', cr.ev.sound, true);
    cr.u.on(document, 'keydown', cr.ev.sound, true);
    cr.u.on(document, 'keydown', function (e) {
      var v = cr.u.$('vcnt');
      if (v && v.style.display != 'none') {
        if (e.key == 'Escape' || e.keyCode == 27) cr.in.it.hv();
        return;
      }
      var d = cr.kb.dir(e);
      if (!d) return;
      e.preventDefault();
      if (d > 0) cr.frms.nxt(); else cr.frms.prv();
    });
  }
};
