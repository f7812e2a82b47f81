// The background image (#bkg in #bkgrr, at the window centre) follows the view more slowly than
// the slide: its longer side is sz * 1400 px, its zoom is the view's log scale eased into 1..15,
// and it pans by the view's pan as a share of the largest pan (175000 * scale), divided by sz.
// The page may set sz and imgsz; the image's own size is used when it is known.
cr.bkg = {
  sz: 0.5,
  imgsz: null,
  upd: function (f) {
    var img = cr.u.$('bkg'), box = cr.u.$('bkgrr');
    if (!img || !box || img.style.display == 'none') return;
    var m2 = cr.m2, z = cr.bkg.imgsz || {}, w = img.naturalWidth || z.w || 1, h = img.naturalHeight || z.h || 1,
      L = cr.bkg.sz * 1400, iw = w >= h ? L : L * w / h, ih = w >= h ? L * h / w : L,
      k = 1 + 14 * m2.bez4(0, 0.3, 1, 1, m2.clamp(Math.log(f.s * 250) / Math.log(62500), 0, 1)),
      t = new cr.Matrix().rotate(f.r).scale(f.s).apply({ x: -f.x, y: -f.y }),
      q = k * Math.max(iw, ih) / 2 / (175000 * f.s * (cr.bkg.sz || 1));
    img.style.width = iw + 'px';
    img.style.height = ih + 'px';
    img.style.left = -iw / 2 + 'px';
    img.style.top = -ih / 2 + 'px';
    box.style.transform = 'translate(' + t.x * q + 'px,' + t.y * q + 'px) rotate(' + f.r + 'deg) scale(' + k + ')';
  }
};
