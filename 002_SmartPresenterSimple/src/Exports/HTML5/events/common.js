// Shared by the event files.
cr.ev = {
  played: false,
  // A control button: its clicks do not reach the slide behind it.
  btn: function (id, fn) {
    var stop = function (e) { e.stopPropagation(); };
    cr.u.on(id, 'click', function (e) { stop(e); fn(e); });
    cr.u.on(id, 'mousedown', stop);
    cr.u.on(id, 'dblclick', stop);
  },
  // Clicks here are not "next frame" clicks.
  ui: function (t) { return t && t.closest && t.closest('#vcnt,#sb,#lr,#dlg,[data-type=video]'); },
  // Starts the back sound on the first key or click if the browser blocked autoplay.
  sound: function () {
    var a = cr.u.$('bga');
    if (cr.ev.played || !a || !(a.currentSrc || a.src)) return;
    cr.ev.played = true;
    if (a.paused) {
      var p = a.play();
      if (p && p.catch) p.catch(cr.u.noop);
    }
  }
};
