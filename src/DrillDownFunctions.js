// Used by the dd() function of a summary report that drills down: places an absolutely positioned DIV.
function moveDiv(id, left, top) {
  var div = document.getElementById(id);
  div.style.left = left + 'px';
  div.style.top = top + 'px';
}

// Used by dd() for the values of the drill-down form's fields, which it writes as quoted attributes.
function escapeAttribute(text) {
  return String(text).replace(/&/g, '&amp;').replace(/'/g, '&#39;').replace(/</g, '&lt;');
}
