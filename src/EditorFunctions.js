// Functions shared by the filter editor and the report designer.

// posts the fields (name, value, name, value...) to a page, into the hidden frame WorkFrame or another target
function postFields(page, fields, target) {
  var form = document.createElement('FORM');
  form.method = 'POST';
  form.action = page;
  form.target = target || 'WorkFrame';
  for (var i = 0; i < fields.length; i += 2) {
    var field = document.createElement('INPUT');
    field.type = 'hidden';
    field.name = fields[i];
    field.value = fields[i + 1];
    form.appendChild(field);
  }
  document.body.appendChild(form);
  form.submit();
  document.body.removeChild(form);
}

// called by the Save, Rename and Delete pages when they finish: shows their message, then acts on
// their action ("SaveFilterAs;id", "RenameReport;id", "DeleteFilter;id"...; '' for nothing more)
function showMessageBox(message, action, flag) {
  document.getElementById('MessageDIV').innerHTML = message;
  if (flag) alert(message.replace(/<[^>]*>/g, ''));
  var parts = action.split(';');
  if (parts.length == 2) reloadEditor(parts[0].indexOf('Delete') == 0 ? 'NEW' : parts[1]);
}

function askName(question, name) {
  var answer = prompt(question, name);
  return (answer == null || answer.replace(/\s/g, '') == '') ? null : answer;
}

// fills a SELECT with options, choosing the one whose value is selected
function fillList(list, names, values, selected) {
  list.options.length = 0;
  for (var i = 0; i < names.length; i++) {
    list.options[i] = new Option(names[i], values[i]);
    if (values[i] == selected) list.selectedIndex = i;
  }
}

// text as HTML, for an element's content or a quoted attribute
function escapeHTML(text) {
  return String(text).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/"/g, '&quot;');
}

// the HTML of an OPTION
function option(value, text, selected) {
  return '<OPTION VALUE="' + escapeHTML(value) + '"' + (selected ? ' SELECTED' : '') + '>' + escapeHTML(text) + '</OPTION>';
}
