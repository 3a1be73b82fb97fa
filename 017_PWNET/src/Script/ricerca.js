// Client functions of the search field (011 PopupRicerca, Popup.ascx) and of the multi-part code editor (019 RicercaAvanzataCodice).
var PRTimer = {};
function PosizioneContainerOpzioni(id, c, vis, giu) {
  var t = $(id + '_Text'), d = $(c); if (!t || !d) return;
  d.style.position = 'absolute'; d.style.zIndex = 1000; d.style.minWidth = t.offsetWidth + 'px'; d.style.left = t.offsetLeft + 'px';
  d.style.top = (giu ? t.offsetTop + t.offsetHeight : t.offsetTop - d.offsetHeight) + 'px';
  if (vis) d.style.display = '';
}
function VisContainerAuto(c, vis) {
  var d = $(c); if (!d) return;
  if (vis) d.style.display = ''; else setTimeout(function () { d.style.display = 'none'; }, 200);
}
function AutoCompleteText(id, c, par, ms, min) {
  var t = $(id + '_Text'), h = $(id + '_Hidden'); if (!t) return;
  clearTimeout(PRTimer[id]); if (h) h.value = t.value;
  if (t.value.length < (min || 1)) { VisContainerAuto(c, false); return; }
  PRTimer[id] = setTimeout(function () {
    AjaxExecute('app=PopupRicerca&page=1&azione=autocomplete&valtext=' + encodeURIComponent(t.value) + par, c, 'POST');
    PosizioneContainerOpzioni(id, c, true, true);
  }, ms || 500);
}
function SelezionaAutocomplete(tid, i) {
  var t = $(tid); if (!t) return;
  for (var k = 0; k < t.rows.length; k++) t.rows[k].className = k == +i ? 'Selected' : '';
}
function ChiudiPopup(w, c) { var e = $(w); if (e && e.win) e.win.destroy(); RemoveAjaxContainerChild(c); }
// multiple selection: the hidden field holds ",code1,code2,"
function MultiSelect(hid, cid, code) {
  var h = $(hid), cb = $(cid); if (!h) return;
  var v = (h.value || ',').replace(',' + code + ',', ','); if (v.charAt(0) != ',') v = ',' + v;
  h.value = (cb && cb.checked) ? v + code + ',' : v;
}
function PRCheckboxSelection(val, tid, group, hid) {
  var t = $(tid); if (!t) return;
  var c = t.querySelectorAll('input[type=checkbox][Group="' + group + '"]');
  for (var i = 0; i < c.length; i++) { c[i].checked = val; MultiSelect(hid, c[i].id, c[i].getAttribute('code')); }
}
function CheckedData(ctl, v) {
  v = (v || '').replace(/^,+|,+$/g, '');
  if ($(ctl + '_Hidden')) $(ctl + '_Hidden').value = v;
  if ($(ctl + '_Text')) { $(ctl + '_Text').value = v; $(ctl + '_Text').className = 'texton'; }
}
// 019: each part's hidden field keeps the part padded to its length; the code is the parts in order
function AggiornaHiddenRicercaAvanzataCodice(g, n, id, ord, inp, ev, len, pad, ctl) {
  var e = $(inp), v = e ? (e.value || '') : '', h = $(id + '_Hidden' + ord);
  if (v != '') while (v.length < len) v = pad + v;
  if (h) h.value = v;
  AggiornaHiddenFinale(g, n, id, ev, ctl);
}
function AggiornaHiddenFinale(g, n, id, ev, ctl) {
  var p = document.querySelectorAll('[id^="' + id + '_Hidden"]'), cod = '', par = '';
  for (var i = 0; i < p.length; i++) {
    var o = p[i].id.substring(id.length + 7); if (o == '' || isNaN(o)) continue;
    cod += p[i].value || ''; par += '&parte' + o + '=' + encodeURIComponent(p[i].value || '');
  }
  if (ctl == 'true') {
    AjaxExecute('app=RicercaAvanzataCodice&page=1&codicegruppo=' + encodeURIComponent(g) + '&idpadre=' + encodeURIComponent(id) + '&funzione=' + encodeURIComponent(ev || '') + par, id + '_Container1', 'POST');
  } else {
    if ($(id + '_Hidden')) $(id + '_Hidden').value = cod;
    if (ev) (0, eval)(ev);
  }
}
// a search field emptied (its text and its code)
function PulisciPopUp(id) { if ($(id + '_Text')) $(id + '_Text').value = ''; if ($(id + '_Hidden')) $(id + '_Hidden').value = ''; }
