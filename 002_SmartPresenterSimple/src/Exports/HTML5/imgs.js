// The control icons, drawn as white strokes (24 unit paths) and set on the img ids of the page.
cr.imgs = {
  p: {
    iaf: 'M5 12h13M12 6l6 6-6 6', iab: 'M19 12H6M12 6l-6 6 6 6',
    irr: 'M18 13a6 6 0 1 1-2-5M17 3v5h-5', irl: 'M6 13a6 6 0 1 0 2-5M7 3v5h5',
    itm: 'M12 4a8 8 0 1 0 0.01 0M12 8v4l3 2', ifs: 'M4 9V4h5M20 9V4h-5M4 15v5h5M20 15v5h-5',
    ilg: 'M12 3a9 9 0 1 0 0.01 0M10 8l5 4-5 4z'
  },
  ld: function () {
    for (var id in cr.imgs.p) {
      var el = cr.u.$(id), c = document.createElement('canvas'), g = c.getContext('2d');
      if (!el || !g || !window.Path2D) continue;
      c.width = c.height = 48;
      g.scale(2, 2);
      g.strokeStyle = '#fff';
      g.lineWidth = 2;
      g.lineCap = g.lineJoin = 'round';
      g.stroke(new Path2D(cr.imgs.p[id]));
      el.src = c.toDataURL();
    }
  }
};
