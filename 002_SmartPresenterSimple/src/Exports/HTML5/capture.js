// Mouse capture: after a press, move(dx, dy) follows the mouse over the whole page until the
// button is released. moved tells whether it was a drag rather than a click.
cr.cap = {
  moved: false,
  start: function (e, move) {
    var x = e.clientX, y = e.clientY;
    cr.cap.moved = false;
    function mv(ev) {
      var dx = ev.clientX - x, dy = ev.clientY - y;
      if (Math.abs(dx) + Math.abs(dy) > 3) cr.cap.moved = true;
      if (!cr.cap.moved) return;
      x = ev.clientX; y = ev.clientY;
      move(dx, dy);
    }
    function up() {
      document.removeEventListener('mousemove', mv);
      document.removeEventListener('mouseup', up);
    }
    document.addEventListener('mousemove', mv);
    document.addEventListener('mouseup', up);
  }
};
