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

// --- help desk ---

// The text of an element (a Label renders as a span).
function hdText(id) {
  var e = document.getElementById(id);
  return e ? (e.textContent || e.innerText || '') : '';
}

// Opens a popup whose address ends with the id shown by a label of this page (lblJobID, lblCatID).
function hdOpenWithId(url, labelId, width, height) {
  return openPopup(url + encodeURIComponent(hdText(labelId)), width, height);
}

// A popup that saved a row hands the row's id (idLabelId) to its opener's hidden box (boxId: txtStatusID,
// txtSID, txtSubCatID of JobEdit and LogEdit), which picks it in its list when posted; an opener without
// that box (a list page) reloads by popupDone.
function hdPopupDone(boxId, idLabelId) {
  var done = document.getElementById('chkClose'), o = window.opener;
  if (done && done.checked && o && !o.closed) {
    var box = o.document.getElementById(boxId);
    if (box) { box.value = hdText(idLabelId); o.document.forms[0].submit(); window.close(); return; }
  }
  popupDone();
}

// JobSearch: writes the chosen filters into the call list's hidden boxes ("全部" = no filter), clears the
// list's other filters and reloads it.
function hdSearch() {
  var o = window.opener;
  if (!o || o.closed || !o.document.getElementById('txtStatus')) { alert('请从服务记录页面开启搜寻'); return false; }
  var d = o.document, inputs = d.getElementById('divFilter').getElementsByTagName('input');
  for (var i = 0; i < inputs.length; i++) inputs[i].value = '';
  var map = { txtComputer: 'txtComputer', txtFrom: 'txtFrom', txtTo: 'txtTo', txtProblem: 'cboProblem', txtSolution: 'cboSolution',
              txtSI: 'cboSI', txtSeverity: 'cboSeverity', txtPriority: 'cboPriority', txtStatus: 'cboStatus' };
  for (var k in map) {
    var v = document.getElementById(map[k]).value;
    d.getElementById(k).value = (v == '0') ? '' : v;
  }
  d.getElementById('chkReload').checked = true;
  d.forms[0].submit();
  window.close();
  return false;
}

// The call list: drops every filter (or keeps only the status filter given) and reloads.
function hdFilter(status) {
  var inputs = document.getElementById('divFilter').getElementsByTagName('input');
  for (var i = 0; i < inputs.length; i++) inputs[i].value = '';
  document.getElementById('txtStatus').value = status || '';
  document.getElementById('chkReload').checked = true;
  document.forms[0].submit();
}

// JobEdit: warns when the supplier chosen is not the computer's maintenance supplier (lblSID).
function checkSiConflict() {
  var si = document.getElementById('cboSI'), ma = hdText('lblSID');
  if (ma != '' && si.value != ma && !confirm('所选的服务供货商并非此计算机的保养合约供货商，确定吗?')) si.value = ma;
}

// --- catalogue ---
// Software, software groups, departments, machine types, peripherals and sites.

// The value of a field of this page, "" when it is missing.
function catValue(id) {
  var e = document.getElementById(id);
  if (!e) return '';
  return (e.value !== undefined && e.tagName != 'SPAN') ? e.value : (e.textContent || e.innerText || '');
}

// The popups of these areas call it from <body onload>. A popup that saved a row hands its id (the box
// boxId of this page, when given) to the opener's box of the same id (Peripherals/Edit's txtBrandID and
// txtCatID, ComputerPeripheral's txtPeripheralID), which picks it in its list when posted; an opener
// without that box (a list page) reloads by popupDone. A list binds its grid afresh on that reload, so the
// rows still ticked in its grid (dgItems) are unticked first: Mono refuses a post whose ticked boxes
// belong to rows bound again.
function catPopupDone(boxId) {
  var done = document.getElementById('chkClose'), o = window.opener;
  if (done && done.checked && o && !o.closed) {
    var box = boxId ? o.document.getElementById(boxId) : null;
    if (box) { box.value = catValue(boxId); o.document.forms[0].submit(); window.close(); return; }
    var grid = o.document.getElementById('dgItems'), inputs = grid ? grid.getElementsByTagName('input') : [];
    for (var i = 0; i < inputs.length; i++) if (inputs[i].type == 'checkbox') inputs[i].checked = false;
  }
  popupDone();
}

// Asks before (de)authorising the ticked rows of the software lists' grid (dgItems); on the computer pages
// (grid dgSoftware) a ticked row is enough.
function checkAuthorize() {
  return document.getElementById('dgItems') ? checkDelete('dgItems', '修改授权') : checkSelect('dgSoftware');
}

// Refuses showing or hiding software on the computer records when no row is ticked.
function checkShowOnComputer() { return checkSelect('dgItems'); }

// The find box of the software list: Enter ticks chkFind and posts the page (a new search from page 1).
function findBoxKeyDown(box, e) {
  e = e || window.event;
  if ((e.keyCode || e.which) != 13) return true;
  if (e.preventDefault) e.preventDefault();
  e.returnValue = false;
  document.getElementById('chkFind').checked = true;
  box.form.submit();
  return false;
}

// Software/Search: a search option (txtOption: 0 all, 1 needs authorising, 2 authorised, 3 licensed,
// 4 installed) with the description typed, from page 1.
function findSoftware(option, description) {
  document.getElementById('txtOption').value = option;
  if (description !== undefined) document.getElementById('txtDescription').value = description;
  document.getElementById('chkFind').checked = true;
  document.forms[0].submit();
  return false;
}

// oblevex/Software/AdvanceSearch: hands the option and the text to the software list that opened it.
function softwareAdvanceSearch() {
  var o = window.opener;
  if (!o || o.closed || !o.findSoftware) { alert('请从软件页面开启搜寻'); return false; }
  o.findSoftware(document.getElementById('cboOption').value, catValue('txtSearch'));
  window.close();
  return false;
}

// Software/Search: opens GroupIt for the ticked software (each row box carries its SoftwareID in "sid").
function groupSoftware() {
  var inputs = camInputs('dgItems'), ids = [];
  for (var i = 0; i < inputs.length; i++) {
    var c = inputs[i];
    var sid = c.getAttribute('sid') || (c.parentNode && c.parentNode.getAttribute && c.parentNode.getAttribute('sid'));
    if (c.type == 'checkbox' && c.checked && sid) ids.push(sid);
  }
  if (ids.length == 0) { alert('请先选择项目'); return false; }
  return openPopup('../oblevex/Software/GroupIt.aspx?id=' + ids.join(','), 460, 300);
}

// The licence box of Software/Edit and Group: a whole number from 0 (0 = no limit).
function validateCAL() {
  var t = document.getElementById('txtCAL');
  if (!t || t.readOnly) return true;
  if (!/^\s*\d+\s*$/.test(t.value)) { alert('许可证数量必须是零或正整数'); return false; }
  return true;
}

// Unauthorised software keeps no licence count: the box is locked while "授权" is not ticked
// (and stays locked where the page made it read-only).
function toggleCAL() {
  var t = document.getElementById('txtCAL'), c = document.getElementById('chkAuthorized');
  if (!t || !c) return;
  if (t.getAttribute('data-ro') == null) t.setAttribute('data-ro', t.readOnly ? '1' : '0');
  t.readOnly = t.getAttribute('data-ro') == '1' || !c.checked;
  t.style.backgroundColor = t.readOnly ? '#eeeeee' : '';
}

// A department's licence box: a whole number from 0, at most avail (when given); a wrong value is put back
// to orig. Pages with lblAllocated show the sum of the boxes there.
function checkValue(box, avail, orig) {
  var v = box.value.replace(/^\s+|\s+$/g, '');
  if (v != '' && !/^\d+$/.test(v)) { alert('许可证数量必须是零或正整数'); box.value = orig || ''; return false; }
  if (avail !== undefined && v != '' && v != orig && parseInt(v, 10) > Math.max(avail, 0)) {
    alert('可分配的许可证数量只有 ' + Math.max(avail, 0));
    box.value = orig || ''; return false;
  }
  var total = document.getElementById('lblAllocated');
  if (total) {
    var inputs = camInputs('dgItems'), sum = 0;
    for (var i = 0; i < inputs.length; i++) if (inputs[i].type == 'text' && /^\d+$/.test(inputs[i].value)) sum += parseInt(inputs[i].value, 10);
    total.innerHTML = sum;
  }
  return true;
}

// Departments/DeptCAL: edit a software title or group, or its split across departments, in a popup.
function edit(id) { return openPopup('../Software/Edit.aspx?SoftwareID=' + id, 460, 360); }
function editGroup(id) { return openPopup('../Software/Group.aspx?GroupID=' + id, 460, 300); }
function deptCal(id) { return openPopup('../Software/softwareDeptCAL.aspx?id=' + id, 520, 480); }
function deptGroupCal(id) { return openPopup('../Software/DeptCAL4SoftwareGroup.aspx?id=' + id, 520, 480); }

// A page that reloads through one of its link buttons (Departments/DeptCAL's cmdReload) rather than by
// chkReload: a popup's popupDone ticks chkReload and submits the form, which then posts that button.
function reloadThrough(buttonId) {
  var f = document.forms[0], submit = f.submit;
  f.submit = function () {
    var r = document.getElementById('chkReload');
    if (r && r.checked) { r.checked = false; f.__EVENTTARGET.value = buttonId; f.__EVENTARGUMENT.value = ''; }
    submit.call(f);
  };
}

// GroupIt: the rows for a new group show only while "< 形成新的群组 >" (0) is chosen.
function toggleTR() {
  var isNew = document.getElementById('cboGroups').value == '0';
  var rows = ['trGroupName', 'trGroupCAL', 'trGroupApproved'];
  for (var i = 0; i < rows.length; i++) {
    var r = document.getElementById(rows[i]);
    if (r) r.style.display = isNew ? '' : 'none';
  }
}

// --- computer ---
// Computer/*.aspx and ComputerPeripheral.aspx. The detail pages (computers, read) show the computer's id in
// lblComputerID and its name in lblComputerName; the list (search) keeps each row's id and name in a hidden
// input beside the row's check box.

function compText(id) {
  var e = document.getElementById(id);
  return e ? (e.textContent || e.innerText || '') : '';
}
function compID() { return compText('lblComputerID'); }
function compName() { return compText('lblComputerName'); }

// The ticked rows of the computer list: [{id, name}].
function compSelected() {
  var list = [], grid = document.getElementById('dgItems');
  var inputs = grid ? grid.getElementsByTagName('input') : [];
  for (var i = 0; i < inputs.length; i++) {
    var c = inputs[i];
    if (c.type != 'checkbox' || !c.checked || c.id.indexOf('selectAll') == 0) continue;
    var cell = c.parentNode;
    while (cell && cell.tagName != 'TD') cell = cell.parentNode;
    var hidden = cell ? cell.getElementsByTagName('input') : [];
    for (var j = 0; j < hidden.length; j++)
      if (hidden[j].type == 'hidden') list.push({ id: hidden[j].value, name: hidden[j].title });
  }
  return list;
}

// search.aspx: the search button reloads the list with the filters shown.
function compFind() {
  document.getElementById('chkReload').checked = true;
  return true;
}
function compBulkEdit() {
  if (compSelected().length == 0) { alert('请先选择计算机'); return false; }
  return openPopup('BulkEdit.aspx', 480, 420);
}
function compAddPeripheral() {
  var sel = compSelected(), ids = [];
  if (sel.length == 0) { alert('请先选择计算机'); return false; }
  for (var i = 0; i < sel.length; i++) ids.push(sel[i].id);
  return openPopup('../ComputerPeripheral.aspx?ComputerID=' + ids.join(','), 520, 480);
}
// Scan or schedule the first ticked computer.
function compScan(url) {
  var sel = compSelected();
  if (sel.length == 0) { alert('请先选择计算机'); return false; }
  return openPopup(url + '?ComputerName=' + encodeURIComponent(sel[0].name), 520, 420);
}
function compRead(id) { openPopup('read.aspx?ComputerID=' + id, 800, 640); }

// The detail pages' links.
function compServiceCall(id) { openPopup('../oblevex/HelpDesk/JobEdit.aspx?ComputerID=' + (id || compID()), 700, 600); }
function compEdit() { openPopup('edit.aspx?ComputerID=' + compID(), 640, 640); }
function compScanThis(url) { openPopup(url + '?ComputerName=' + encodeURIComponent(compName()), 520, 420); }
function compLog() { location.href = 'log.aspx?name=' + encodeURIComponent(compName()); }
function compPrint() { window.open('PrintTemplate.aspx?ComputerID=' + compID(), '_blank'); }
function compRefresh() { location.href = 'computers.aspx?ComputerID=' + compID(); }
function compEditPeripheral(id) { openPopup('../ComputerPeripheral.aspx?ComputerPeripheralID=' + id + '&ComputerID=' + compID(), 520, 480); }
function compAddPeripheralTo() { openPopup('../ComputerPeripheral.aspx?ComputerID=' + compID(), 520, 480); }
function compSoftware(id) { openPopup('../Software/Edit.aspx?SoftwareID=' + id, 520, 420); }

// read.aspx: move the ticked peripherals to the computer chosen.
function moveAcc() {
  if (!checkSelect('dgPeripherals')) return false;
  var to = document.getElementById('cboComputers');
  if (!to || to.value == '0') { alert('请选择计算机'); return false; }
  return confirm('确定转移所选外设至 ' + to.options[to.selectedIndex].text + '?');
}

// Copies this popup's fields into its opener's (pairs of opener id, own id; own id '' clears), ticks the
// opener's flag box, submits the opener and closes.
function compToOpener(pairs, flag) {
  var o = window.opener;
  if (!o || o.closed || !o.document.getElementById(flag)) { alert('请从计算机列表开启'); return false; }
  for (var i = 0; i + 1 < pairs.length; i += 2) {
    var to = o.document.getElementById(pairs[i]), from = pairs[i + 1] ? document.getElementById(pairs[i + 1]) : null;
    if (to) to.value = from ? from.value : '';
  }
  o.document.getElementById(flag).checked = true;
  o.document.forms[0].submit();
  window.close();
  return false;
}

// AdvanceSearch.aspx: the filters go to the list's filter boxes.
function compAdvSearch() {
  return compToOpener(['txtDeptID', 'cboDeptID', 'txtSiteID', 'cboSiteID', 'txtTypeID', 'cboTypeID', 'txtStatusID', 'cboStatus',
    'txtMAVendor', 'cboSI', 'txtComputerName', 'txtComputerName', 'txtUserName', 'txtUserName', 'txtIP', 'txtIP',
    'txtModel', 'txtModel', 'txtOS', 'txtOS', 'txtSerialNo', 'txtSerialNo', 'txtAssetNo', 'txtAssetNo', 'txtVendor', 'txtVendor',
    'txtPODate', 'txtPODate', 'txtInvoiceNo', 'txtInvoiceNo', 'txtPO', 'txtPO', 'txtMAExpiryDate', 'txtMAExpiryDate',
    'txtMANo', 'txtMANo'], 'chkReload');
}

// BulkEdit.aspx (its cmdSave): the new values go to the list's *4Update boxes.
function postBack() {
  return compToOpener(['txtUpdateWhat', 'cboUpdateWhat', 'txtDeptID4Update', 'cboDepartment', 'txtSiteID4Update', 'cboSite',
    'txtTypeID4Update', 'cboType', 'txtStatusID4Update', 'cboStatus', 'txtVendor4Update', 'txtVendor',
    'txtPODate4Update', 'txtPODate', 'txtPO4Update', 'txtPO', 'txtInvoiceNo4Update', 'txtInvoiceNo', 'txtEmail', 'txtEmail',
    'txtCc', 'txtCc', 'txtMAVendor4Update', 'cboSI', 'txtMAStartDate4Update', 'txtMAStartDate',
    'txtMAExpiryDate4Update', 'txtMAExpiryDate', 'txtMANo4Update', 'txtMANo'], 'chkUpdate');
}

// log.aspx: search all scan logs for a text.
function compFindLog() {
  var s = document.getElementById('txtFind').value;
  if (s.replace(/\s/g, '') == '') return false;
  location.href = 'FindLog.aspx?s=' + encodeURIComponent(s);
  return false;
}

// --- scanner ---

// scan.aspx: scannerInit() comes from scanner/j.js and the CAM control, which run only in Internet Explorer on Windows.
function startScan() {
  if (typeof scannerInit == 'function') scannerInit();
  else alert('扫瞄程序 (scanner/j.js, CAM.CAB) 只能在 Windows 的 Internet Explorer 中执行。');
}

// schedule.aspx: an empty server target starts as this site (the labels the page filled).
function scheduleInit() {
  var pairs = [['txtServer', 'lblServer'], ['txtPort', 'lblPort'], ['txtApp', 'lblApp']];
  for (var i = 0; i < pairs.length; i++) {
    var t = document.getElementById(pairs[i][0]);
    if (t && t.value == '') t.value = document.getElementById(pairs[i][1]).innerHTML;
  }
}

// schedule.aspx: the schedule as the client service's init.config (KEY=VALUE, read on its first start).
function scheduleConfig() {
  if (typeof Page_ClientValidate == 'function' && !Page_ClientValidate()) return;
  function v(id) { return document.getElementById(id).value.replace(/^\s+|\s+$/g, ''); }
  function b(id) { return document.getElementById(id).checked ? 'True' : 'False'; }
  var days = [['MONDAY', 'chkMon'], ['TUESDAY', 'chkTue'], ['WEDNESDAY', 'chkWed'], ['THURSDAY', 'chkThur'],
              ['FRIDAY', 'chkFri'], ['SATURDAY', 'chkSat'], ['SUNDAY', 'chkSun']];
  var lines = ['SERVER=' + v('txtServer'), 'PORT=' + v('txtPort'), 'APPNAME=' + v('txtApp'), 'SERVERTYPE=-4',
               'FREQUENCY=' + (document.getElementById('rdoDaily').checked ? '-1' : '-2')];
  for (var i = 0; i < days.length; i++) lines.push(days[i][0] + '=' + b(days[i][1]));
  lines.push('TIME1=' + v('txtTime1'), 'TIME1ENABLED=' + b('chkTime1Enabled'), 'TIME2=' + v('txtTime2'), 'TIME2ENABLED=' + b('chkTime2Enabled'));
  var box = document.getElementById('txtConfig');
  box.value = lines.join('\n');
  box.style.display = '';
  document.getElementById('lblConnectMsg').innerHTML = '执行时间表已产生 (init.config):';
}

// --- security ---

function setPass(url) { return openPopup(url, 420, 260); }

// --- settings ---

// Config.aspx: the yes/no switches of the mail alerts (RadioButtonLists rbl11 ... rbl27, yes first).
function camSwitchOn(id) {
  var yes = document.getElementById(id + '_0');
  return yes != null && yes.checked;
}
function camEnableSwitches(ids, on) {
  for (var i = 0; i < ids.length; i++) {
    for (var j = 0; j < 2; j++) {
      var r = document.getElementById('rbl' + ids[i] + '_' + j);
      if (r) r.disabled = !on;
    }
  }
}
// The master switch (rbl11): with it off, no alert can be chosen.
function enableConfig() {
  var on = camSwitchOn('rbl11');
  camEnableSwitches([12, 17, 18, 19, 20, 21, 22, 23, 24, 25], on);
  enableConfig12();
}
// "Mail after a scan" (rbl12): the alerts that such a mail reports.
function enableConfig12() {
  camEnableSwitches([13, 14, 15, 16, 26, 27], camSwitchOn('rbl11') && camSwitchOn('rbl12'));
}

// --- system log ---

// Today as yyyy-mm-dd (the date links of FendaVia/Log.aspx and ClearLog.aspx).
function camToday() {
  var d = new Date(), m = d.getMonth() + 1, day = d.getDate();
  return d.getFullYear() + '-' + (m < 10 ? '0' : '') + m + '-' + (day < 10 ? '0' : '') + day;
}

// --- report ---
// The drill-downs of the report pages (all in /Report/). Each opens its list in one window of its own.
// Pages whose functions of the same name take other arguments (openComputers, read, readByGroup)
// define them in their own markup on top of reportQuery and reportOpen.

function reportOpen(url) {
  var w = window.open(url, 'reportList', 'width=900,height=600,resizable=yes,scrollbars=yes');
  if (w) w.focus();
}

// "?Key=value&..." from pairs of key and value, leaving out the empty values.
function reportQuery(pairs) {
  var q = '';
  for (var i = 0; i + 1 < pairs.length; i += 2) {
    var v = pairs[i + 1];
    if (v === undefined || v === null || String(v) == '') continue;
    q += (q == '' ? '?' : '&') + pairs[i] + '=' + encodeURIComponent(v);
  }
  return q;
}

// The computer list for the query string a report built ("?DeptID=3&TypeID=1"),
// or one computer's detail for its id (a column of computers).
function openComputer(arg) {
  if (String(arg).charAt(0) == '?') reportOpen('../Computer/search.aspx' + arg);
  else reportOpen('../Computer/read.aspx?ComputerID=' + arg);
}

// The help-desk job list for the query string a report built.
function openJob(query) { reportOpen('../oblevex/HelpDesk/Job.aspx' + query); }
