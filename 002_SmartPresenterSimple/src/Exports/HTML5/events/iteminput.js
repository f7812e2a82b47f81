// Called from the item markup: clk(el, 1) on click, clk(el, 2) on double click; hv() hides the
// video box and phv(event) keeps clicks on the video inside it.
cr.in.it = {
  clk: function (el, n) {
    var video = el.getAttribute('data-type') == 'video';
    if (n == 1 && video) cr.in.it.sv(el.getAttribute('data-src'));
    else if (n == 2 && !video) {
      cr.frms.i = cr.frms.was; // the double click's first click went forward: take that back
      cr.frms.held = false;
      cr.za.go(cr.vth.fit(cr.tr(el)));
    }
  },
  sv: function (src) {
    var v = cr.u.$('vd'), c = cr.u.$('vcnt');
    if (!v || !c || !src) return;
    v.src = src;
    c.style.display = 'block';
    var p = v.play();
    if (p && p.catch) p.catch(cr.u.noop);
  },
  hv: function () {
    var v = cr.u.$('vd'), c = cr.u.$('vcnt');
    if (v) v.pause();
    if (c) c.style.display = 'none';
  },
  phv: function (e) { if (e) e.stopPropagation(); }
};
