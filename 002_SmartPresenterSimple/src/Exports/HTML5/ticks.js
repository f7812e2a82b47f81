// The animation clock: functions added here run once per animation frame with the time in ms
// and stay while they return true.
cr.tk = {
  fns: [],
  on: false,
  add: function (f) {
    cr.tk.fns.push(f);
    if (!cr.tk.on) {
      cr.tk.on = true;
      requestAnimationFrame(cr.tk.run);
    }
  },
  run: function (now) {
    var t = cr.tk, l = t.fns;
    t.fns = [];
    for (var i = 0; i < l.length; i++) if (l[i](now)) t.fns.push(l[i]);
    if (t.fns.length) requestAnimationFrame(t.run); else t.on = false;
  }
};
