// An exported item (id pelemN) as a box: data-x/y is its top left before its transform, data-s
// its scale and data-r its rotation about its centre (translate, rotate, scale, as written).
cr.tr = function (el) {
  var n = function (a, d) { return cr.u.num(el.getAttribute('data-' + a), d); },
    w = el.offsetWidth || cr.u.num(el.getAttribute('width'), 0),
    h = el.offsetHeight || cr.u.num(el.getAttribute('height'), 0),
    s = n('s', 1);
  return { el: el, type: el.getAttribute('data-type'), x: n('x', 0) + w / 2, y: n('y', 0) + h / 2, w: w * s, h: h * s, r: n('r', 0) };
};
// The four corners of a box on the canvas.
cr.tr.corners = function (b) {
  var m = new cr.Matrix().translate(b.x, b.y).rotate(b.r), c = [];
  for (var i = 0; i < 4; i++) c.push(m.apply({ x: (i % 3 ? 0.5 : -0.5) * b.w, y: (i < 2 ? -0.5 : 0.5) * b.h }));
  return c;
};
cr.tr.all = function () {
  var rr = cr.u.$('rr');
  return rr ? rr.querySelectorAll('[id^=pelem]') : [];
};
