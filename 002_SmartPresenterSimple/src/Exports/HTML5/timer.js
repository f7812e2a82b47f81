// A timed run on the clock: step(p) gets the progress 0..1 on each tick for ms milliseconds,
// then done() is called. stop() ends it where it is.
cr.Timer = function (ms, step, done) {
  this.ms = ms;
  this.step = step;
  this.done = done;
  this.on = false;
};
cr.Timer.prototype.start = function () {
  var me = this, t0 = null;
  me.on = true;
  cr.tk.add(function (now) {
    if (!me.on) return false;
    if (t0 === null) t0 = now;
    var p = me.ms > 0 ? Math.min(1, (now - t0) / me.ms) : 1;
    me.step(p);
    if (p < 1) return true;
    me.on = false;
    if (me.done) me.done();
    return false;
  });
  return me;
};
cr.Timer.prototype.stop = function () { this.on = false; };
