// Small DOM helpers.
cr.u = {
  $: function (id) { return typeof id == 'string' ? document.getElementById(id) : id; },
  on: function (el, ev, fn, opt) {
    el = cr.u.$(el);
    if (el) el.addEventListener(ev, fn, opt || false);
  },
  // Reads a number written by the exporter; a decimal comma is taken as a point.
  num: function (s, d) {
    var v = parseFloat(String(s).replace(',', '.'));
    return isNaN(v) ? d : v;
  },
  noop: function () {}
};
