// Menu functions: called by the menu that GlobalModule.WriteMainMenu writes on every page.

function menuMouseOver(cell) {
  cell.style.backgroundColor = '#DDDDFF';
  cell.style.cursor = 'pointer';
}

function menuMouseOut(cell) {
  cell.style.backgroundColor = '';
}

// shows the drop-down Admin Menu under its cell, and hides it again
function showMenu(cell) {
  var menu = document.getElementById('DropDownMenu');
  if (menu.style.visibility == 'visible') {
    menu.style.visibility = 'hidden';
    return;
  }
  var left = 0, top = cell.offsetHeight;
  for (var e = cell; e; e = e.offsetParent) {
    left += e.offsetLeft;
    top += e.offsetTop;
  }
  menu.style.left = left + 'px';
  menu.style.top = top + 'px';
  menu.style.visibility = 'visible';
}

function selectMenu(item) {
  var pages = {1: 'SelectReport.aspx', 2: 'ReportDesigner.aspx', 3: 'FilterEditor.aspx',
    4: 'ViewEditUsers.aspx', 5: 'AddNewUser.aspx', 6: 'ViewEditDataSources.aspx',
    7: 'AddNewDataSource.aspx', 9: 'Logoff.aspx'};
  if (pages[item]) document.location.href = pages[item];
}

function displayHelp(page) {
  window.open(page, 'Help', 'width=520,height=420,resizable=yes,scrollbars=yes');
}
