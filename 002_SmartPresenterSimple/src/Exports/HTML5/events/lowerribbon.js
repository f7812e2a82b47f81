// The lower ribbon: back, forward, timed play (a frame every ms) and full screen.
cr.bnd.lr = {
  ms: 5000,
  iv: 0,
  init: function () {
    cr.ev.btn('bab', function () { cr.frms.prv(); });
    cr.ev.btn('baf', function () { cr.frms.nxt(); });
    cr.ev.btn('btmc', function () { cr.bnd.lr.auto(); });
    cr.ev.btn('bfs', function () { cr.bnd.lr.full(); });
  },
  auto: function () {
    var me = cr.bnd.lr, b = cr.u.$('btmc');
    if (me.iv) { clearInterval(me.iv); me.iv = 0; }
    else me.iv = setInterval(function () { if (!cr.frms.nxt()) me.auto(); }, me.ms);
    if (b) b.classList.toggle('on', !!me.iv);
  },
  full: function () {
    var d = document, el = d.documentElement, p,
      on = d.fullscreenElement || d.webkitFullscreenElement,
      f = on ? d.exitFullscreen || d.webkitExitFullscreen : el.requestFullscreen || el.webkitRequestFullscreen;
    if (f) p = f.call(on ? d : el);
    if (p && p.catch) p.catch(cr.u.noop);
  }
};
