// Used by the dd() function of a summary report that drills down: places an absolutely positioned DIV.
function moveDiv(id, left, top) {
  var div = document.getElementById(id);
  div.style.left = left + 'px';
  div.style.top = top + 'px';
}
