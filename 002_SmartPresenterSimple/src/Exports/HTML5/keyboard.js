// Keys: forward is right, down, space and page down; back is left, up and page up.
cr.kb = {
  fwd: { ArrowRight: 1, Right: 1, ArrowDown: 1, Down: 1, ' ': 1, Spacebar: 1, PageDown: 1, 39: 1, 40: 1, 32: 1, 34: 1 },
  back: { ArrowLeft: 1, Left: 1, ArrowUp: 1, Up: 1, PageUp: 1, 37: 1, 38: 1, 33: 1 },
  // 1 forward, -1 back, 0 any other key.
  dir: function (e) {
    if (e.altKey || e.ctrlKey || e.metaKey) return 0;
    var k = e.key || e.keyCode;
    return cr.kb.fwd[k] ? 1 : cr.kb.back[k] ? -1 : 0;
  }
};
