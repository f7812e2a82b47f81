// The player's namespace. Every file below adds its part to cr.
var cr = cr || {};
cr.bnd = cr.bnd || {}; // event bindings, one object per part of the page, each with an init()
cr.in = cr.in || {};   // input handlers called from the item markup (cr.in.it)
