// Client-side functions that the cam pages name in their attributes. Pages include it as
// <script src="<depth>scripts/cam.js"></script>. Each area keeps its page-specific functions in its own section.

// --- shared ---

// The form fields of a grid (by id) or of the whole page.
function camInputs(gridId) {
  var root = gridId ? document.getElementById(gridId) : document;
  return root ? root.getElementsByTagName('input') : [];
}

// Ticked check boxes of a grid or of the page, leaving out the hidden state boxes (chkReload, chkClose ...).
function camTicked(gridId) {
  var inputs = camInputs(gridId), n = 0;
  for (var i = 0; i < inputs.length; i++) {
    var c = inputs[i];
    if (c.type == 'checkbox' && c.checked && c.offsetParent != null && c.id.indexOf('selectAll') != 0) n++;
  }
  return n;
}

// Highlights the row of a ticked check box; unticking a row also unticks the grid's "select all" box.
function setTDColor(chk, selectAllId) {
  var row = chk.parentNode;
  while (row && row.tagName != 'TR') row = row.parentNode;
  if (row) row.style.backgroundColor = chk.checked ? '#ffffcc' : '';
  if (selectAllId && !chk.checked) {
    var all = document.getElementById(selectAllId);
    if (all) all.checked = false;
  }
}

// A "select all" header box: ticks or unticks every row box of its table.
function selectAll(chk) {
  var table = chk.parentNode;
  while (table && table.tagName != 'TABLE') table = table.parentNode;
  var inputs = table.getElementsByTagName('input');
  for (var i = 0; i < inputs.length; i++) {
    if (inputs[i].type == 'checkbox' && inputs[i] != chk) { inputs[i].checked = chk.checked; setTDColor(inputs[i]); }
  }
}

// Refuses an action when no row is ticked.
function checkSelect(gridId) {
  if (camTicked(gridId) == 0) { alert('请先选择项目'); return false; }
  return true;
}

// Asks before deleting the ticked rows of a grid (or of the page).
function checkDelete(gridId, verb) {
  if (!checkSelect(gridId)) return false;
  return confirm('确定' + (verb || '删除') + '所选项目?');
}

// Opens a page in a popup window.
function openPopup(url, width, height) {
  var w = window.open(url, '_blank', 'width=' + (width || 600) + ',height=' + (height || 480) + ',resizable=yes,scrollbars=yes');
  if (w) w.focus();
  return false;
}

// The popup protocol: a popup whose save ticked chkClose tells its opener to reload (by ticking the opener's
// chkReload and submitting its form) and closes itself. Popups call it from <body onload>.
function popupDone() {
  var done = document.getElementById('chkClose');
  if (!done || !done.checked) return;
  if (window.opener && !window.opener.closed) {
    var reload = window.opener.document.getElementById('chkReload');
    if (reload) { reload.checked = true; window.opener.document.forms[0].submit(); }
  }
  window.close();
}

// --- security ---

function setPass(url) { return openPopup(url, 420, 260); }
