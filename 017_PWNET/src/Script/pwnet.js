// PWNET client functions called by the scripts the server emits. Small stand-in for Prototype ($, $H, setStyle)
// and for the Prototype Window Class (new Window(id,{...}); setContent; showCenter; close/destroy).
function $(id) {
  var e = typeof id == 'string' ? document.getElementById(id) : id;
  if (e && !e.setStyle) {
    e.setStyle = function (s) { for (var k in s) this.style[k] = s[k]; return this; };
    e.show = function () { this.style.display = ''; return this; };
    e.hide = function () { this.style.display = 'none'; return this; };
  }
  return e;
}
function $H(o) { return { o: o || {}, set: function (k, v) { this.o[k] = v; }, get: function (k) { return this.o[k]; } }; }
// the pages' jQuery alias: Debian's jQuery with jQuery UI (Script/jquery.js, laid by start.sh); without it, for the one element
// a selector names: its keyup handler added, an event triggered
var j = typeof jQuery == 'function' ? jQuery : function (s) {
  var e = document.querySelector(s);
  if (e) { e.keyup = function (f) { e.addEventListener('keyup', f); return e; }; e.trigger = function (n) { e.dispatchEvent(new Event(n)); return e; }; }
  return e;
};
// toolbar plugin on a button (.toolbar({content, event, hideOnClick})): its options' box, hidden at first, opens below
// the button on the event and closes on a choice
if (j.fn && !j.fn.toolbar) j.fn.toolbar = function (o) {
  return this.each(function () {
    var b = this, m = j(o.content);
    j(b).on(o.event || 'click', function () { var r = b.getBoundingClientRect(); m.css({ position: 'fixed', left: r.left, top: r.bottom, zIndex: 1000 }).toggle(); });
    if (o.hideOnClick) m.on('click', 'a', function () { m.hide(); });
  });
};
function GetBrowser() { var u = navigator.userAgent; return /Firefox/.test(u) ? 'FF' : (/Trident|MSIE/.test(u) ? 'IE' : 'NN'); }
function RunScripts(el) {
  var s = el.getElementsByTagName('script'), c = [];
  for (var i = 0; i < s.length; i++) c.push(s[i].text);
  for (i = 0; i < c.length; i++) { try { (0, eval)(c[i]); } catch (ex) { if (window.console) console.log(ex, c[i]); } }
}
// params: query string; container: id of the element that receives #ExecuteAjaxResult; win: window to destroy first
function AjaxExecute(params, container, method, win) {
  if (!container) { var m = /(?:^|&)container=([^&]*)/.exec(params); container = m ? decodeURIComponent(m[1]) : ''; }
  if (win && $(win) && $(win).win) $(win).win.destroy();
  var x = new XMLHttpRequest(), post = (method || 'POST').toUpperCase() != 'GET';
  x.open(post ? 'POST' : 'GET', 'ExecuteAjax.aspx' + (post ? '' : '?' + params), true);
  if (post) x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded; charset=UTF-8');
  WindowLoadingVisible(true);
  x.onreadystatechange = function () {
    if (x.readyState != 4) return;
    WindowLoadingVisible(false);
    var t = document.createElement('div'); t.innerHTML = x.responseText;
    var r = t.querySelector('#ExecuteAjaxResult') || t, c = $(container);
    if (c) { c.innerHTML = r.innerHTML; RunScripts(c); } else RunScripts(r);
  };
  x.send(post ? params : null);
}
function WindowLoadingVisible(v) { var l = $('ContainerLoading'); if (l) l.style.display = v ? 'block' : 'none'; }
function ImpostaDimensioniModal() { var m = $('ContainerLoading'); if (m) m.style.display = 'none'; }
function ImpostaDimensioniLoading() { }
function RemoveAjaxContainerChild(id) { var c = $(id); if (c) c.innerHTML = ''; }
function SetFocus(id) { var e = $(id); if (e && e.focus) try { e.focus(); } catch (ex) { } }
// Window stand-in
function Window(id, o) {
  this.id = id; this.o = o || {}; var old = $(id); if (old && old.win) old.win.destroy();
  var d = document.createElement('div'); d.id = id; d.className = 'dialog'; d.win = this; this.el = d;
  d.style.width = (this.o.width || 400) + 'px';
  var h = document.createElement('div'); h.className = 'dialog_title'; h.appendChild(document.createTextNode(this.o.title || ''));
  if (this.o.closable !== false) { var b = document.createElement('span'); b.className = 'dialog_close'; b.innerHTML = '&times;'; var w = this; b.onclick = function () { w.close(); }; h.appendChild(b); }
  d.appendChild(h); this.body = document.createElement('div'); this.body.className = 'dialog_content';
  this.body.style.height = (this.o.height || 300) + 'px'; d.appendChild(this.body);
}
Window.keepMultiModalWindow = true;
Window.prototype = {
  setContent: function (cid) { var c = $(cid); if (!c) return; this.c = c; this.p = c.parentNode; this.n = c.nextSibling; this.body.appendChild(c); },
  setDestroyOnClose: function () { }, setAlertOnClose: function (id, m) { this.alert = m; }, unsetAlertOnClose: function () { this.alert = null; },
  showCenter: function (modal) {
    if (modal) { this.ov = document.createElement('div'); this.ov.className = 'overlay_dialog'; document.body.appendChild(this.ov); }
    document.body.appendChild(this.el); var e = this.el;
    e.style.left = Math.max(0, (window.innerWidth - e.offsetWidth) / 2) + 'px';
    e.style.top = Math.max(0, (window.innerHeight - e.offsetHeight) / 2) + 'px';
    if (this.o.onShow) this.o.onShow();
  },
  maximize: function () { this.el.style.left = '0'; this.el.style.top = '0'; this.el.style.width = '100%'; this.body.style.height = (window.innerHeight - 30) + 'px'; },
  destroy: function () {
    if (this.c && this.p) this.p.insertBefore(this.c, this.n && this.n.parentNode == this.p ? this.n : null);
    if (this.ov && this.ov.parentNode) this.ov.parentNode.removeChild(this.ov);
    if (this.el.parentNode) this.el.parentNode.removeChild(this.el);
  },
  close: function () { if (this.alert && !confirm(this.alert)) return; this.destroy(); if (this.o.onClose) this.o.onClose(); }
};
// keyboard lists (KeyboardManager): a list maps a key name to the id of the element clicked
var ActionKeyGroupList = $H(), FunctionKeyGroupList = $H(), ActiveActionKeys = [], ActiveFunctionKeys = [], EscWindow = null;
function ActivateActionKeyList(n) { ActiveActionKeys.push(n); }
function ActivateFunctionKeyList(n) { ActiveFunctionKeys.push(n); }
function DeActivateActionKeyList(n) { ActiveActionKeys = ActiveActionKeys.filter(function (k) { return k != n; }); }
function DeActivateFunctionKeyList(n) { ActiveFunctionKeys = ActiveFunctionKeys.filter(function (k) { return k != n; }); }
function SostituisciFunctionKey(k, id) { var n = ActiveFunctionKeys[ActiveFunctionKeys.length - 1]; if (n && FunctionKeyGroupList.get(n)) FunctionKeyGroupList.get(n).set(k, id); }
function SettaEscKeyXChiusuraWindow(id) { EscWindow = id; }
function EliminaEscKeyXChiusuraWindow() { EscWindow = null; }
document.addEventListener('keydown', function (ev) {
  var map = { 13: 'EnterKey', 38: 'ArrowUpKey', 40: 'ArrowDownKey', 33: 'PageUpKey', 34: 'PageDownKey', 35: 'EndKey', 36: 'StartKey' }, k = map[ev.keyCode], l, id;
  if (ev.keyCode == 27 && EscWindow && $(EscWindow) && $(EscWindow).win) { $(EscWindow).win.close(); return; }
  if (ev.keyCode >= 113 && ev.keyCode <= 123) { k = 'F' + (ev.keyCode - 111) + 'Key'; l = FunctionKeyGroupList.get(ActiveFunctionKeys[ActiveFunctionKeys.length - 1]); }
  else l = ActionKeyGroupList.get(ActiveActionKeys[ActiveActionKeys.length - 1]);
  id = l && k ? l.get(k) : ''; if (id && $(id)) { ev.preventDefault(); $(id).click(); }
});
// header of the tab browser (HeaderBrowser.ascx) and its iframes Browser_Div_n
function AggiornamentoHeader(azione, p1, p2, p3, p4, p5, azienda, gruppo) {
  var e = encodeURIComponent;
  AjaxExecute('app=headerbrowser&azione=' + e(azione) + '&url=' + e(p1 || '') + '&titolo=' + e(p2 || '') + '&descrizione=' + e(p3 || '') + '&icona=' + e(p4 || '') + '&azienda=' + e(azienda || '') + '&gruppo=' + e(gruppo || ''), 'Div_HeaderBrowser', 'POST');
}
function MostraTab(n) { for (var i = 0; $('Browser_Div_' + i); i++) $('Browser_Div_' + i).style.display = i == n ? '' : 'none'; }
function ApriTab(n, url) { var f = $('Browser_Div_' + n); if (f) { f.src = url; MostraTab(n); } }
function ChiudiTab(n) { var f = $('Browser_Div_' + n); if (f) f.src = 'about:blank'; MostraTab(0); }
function setIframSize(id) { var f = $(id); if (f) { f.style.width = '100%'; f.style.height = (window.innerHeight - 40) + 'px'; } }
function AssegnaAltezzaTabella(id, perc, off) { var t = $(id); if (t) t.style.height = (window.innerHeight * perc / 100 - off) + 'px'; }
// instant messages
function PosizionaControllaMessaggiIstantanei(id) { var c = $(id); if (c) c.className = 'ContainerMessaggiIstantanei'; }
function ControllaMessaggiIstantanei(c, ga, u, g, a, ripeti) {
  var e = encodeURIComponent;
  AjaxExecute('app=controllamessaggiistantanei&containermessaggi=' + e(c) + '&gruppoazienda=' + e(ga) + '&utente=' + e(u) + '&gruppo=' + e(g) + '&azienda=' + e(a), c + '_Ajax', 'POST');
  setTimeout(function () { ControllaMessaggiIstantanei(c, ga, u, g, a, true); }, 60000);
}
function ControllaMessaggiIstantanei_ScriviMessaggio(c, i, titolo, desc) {
  var d = $(c); if (!d) return; var m = document.createElement('div'); m.className = 'MessaggioIstantaneo';
  m.innerHTML = '<b></b><br/><span></span>'; m.firstChild.textContent = titolo; m.lastChild.textContent = desc;
  m.onclick = function () { d.removeChild(m); }; d.appendChild(m); d.style.display = 'block';
}
function ControllaAvanzamentoProcessi_ScriviProcesso(c, titolo, desc) { ControllaMessaggiIstantanei_ScriviMessaggio(c, 0, titolo, desc); }
// fields and tables
function PadLeftNumber(v, n) { v = String(v == null ? '' : v); while (v.length < n) v = '0' + v; return v; }
function CheckTextBoxValue(el, t) {
  var re = { number: /[^0-9]/g, decimal: /[^0-9.,\-]/g, hour: /[^0-9]/g, minute: /[^0-9]/g, day: /[^0-9]/g, month: /[^0-9]/g, year: /[^0-9]/g }[t];
  if (re) el.value = el.value.replace(re, '');
  if ((t == 'hour' && +el.value > 23) || (t == 'minute' && +el.value > 59)) el.value = '';
}
function CheckboxSelection(v, tid) { var t = $(tid); if (!t) return; var c = t.querySelectorAll('input[type=checkbox]'); for (var i = 0; i < c.length; i++) c[i].checked = v; }
function CheckedDataToString(tid, attr) {
  var t = $(tid), r = []; if (!t) return '';
  var c = t.querySelectorAll('input[type=checkbox],input[type=radio]'); for (var i = 0; i < c.length; i++) if (c[i].checked && c[i].getAttribute(attr)) r.push(c[i].getAttribute(attr));
  return r.join(',');
}
function UnCheckedDataToString(tid, attr) {
  var t = $(tid), r = []; if (!t) return '';
  var c = t.querySelectorAll('input[type=checkbox]'); for (var i = 0; i < c.length; i++) if (!c[i].checked && c[i].getAttribute(attr)) r.push(c[i].getAttribute(attr));
  return r.join(',');
}
function CalcPwdComplexity(p, x, id, levels) {
  var s = 0; if (p.length >= 8) s++; if (/[0-9]/.test(p)) s++; if (/[a-z]/.test(p) && /[A-Z]/.test(p)) s++; if (/[^A-Za-z0-9]/.test(p)) s++;
  var b = $(id); if (!b) return; b.value = s; b.setAttribute('value', s); b.style.width = (s * 25) + '%';
  var tx = $(id + '_Text'); if (tx && levels) tx.innerHTML = levels[s] || '';
}
// menus (CascadeMenu) and scroll tables
function VisualizzaMenu(menu, ctl) { var m = $(menu), c = $(ctl); if (!m) return; if (m.style.display == 'block') { m.style.display = 'none'; return; } var r = c ? c.getBoundingClientRect() : { left: 0, bottom: 0 }; m.style.position = 'fixed'; m.style.left = r.left + 'px'; m.style.top = r.bottom + 'px'; m.style.display = 'block'; }
function VisualizzaMenuMouse(menu, ev) { var m = $(menu); if (!m) return; if (m.style.display == 'block') { m.style.display = 'none'; return; } m.style.position = 'fixed'; m.style.left = ev.clientX + 'px'; m.style.top = ev.clientY + 'px'; m.style.display = 'block'; }
function CambiaStato(id, s) { var m = $(id); if (m) m.setAttribute('stato', s); }
function VisualStato(id) { var m = $(id); if (m && m.getAttribute('stato') == 'out') m.style.display = 'none'; }
function CancellaFigli(id, js) { var m = $(id); if (m) m.style.display = 'none'; if (js) (0, eval)(js); }
function ScrollaContainer(id, h) { var c = $(id); if (c) { c.style.overflowY = 'auto'; if (+h > 0) c.style.maxHeight = h + 'px'; } }
function ToogleNode(el) { var n = el.parentNode && el.parentNode.nextSibling; if (n && n.style) n.style.display = n.style.display == 'none' ? '' : 'none'; }
// numbers typed with a comma or a dot; a number shown with d decimals
function NumeroTesto(v) { var n = parseFloat(String(v == null ? '' : v).replace(',', '.')); return isNaN(n) ? 0 : n; }
function TestoNumero(n, d) { return (+n).toFixed(d); }
function DisabilitaPopUp(id, off) { ['_Text', '_ButtonSearch', '_ButtonClear'].forEach(function (p) { if ($(id + p)) $(id + p).disabled = off; }); }
// 001 cost-centre split (window windowsistcontaanal): rows <ctl>_TextVal_<account>_<n> (n = 0..last), popups GestCentroDiCosto/GestVoceDiCosto_<account>_<n>
function CopiaPopUpValue(ctl, da, a) { ['_Text', '_Hidden', '_HiddenDescription'].forEach(function (p) { var s = $(ctl + '_' + da + p), t = $(ctl + '_' + a + p); if (s && t) t.value = s.value; }); }
function SommaRighe(ctl, txt, last) { var s = 0; for (var i = 0; i <= last; i++) if ($(ctl + '_' + txt + '_' + i)) s += NumeroTesto($(ctl + '_' + txt + '_' + i).value); return s; }
// the row added after row r gets what is left of the account's total
function CompilaResiduoDaText(ctl, r, tot, txt, cell) { var t = $(ctl + '_' + txt + '_' + (r + 1)); if (t) t.value = TestoNumero(tot - SommaRighe(ctl, txt, r), 2); }
// the account's hidden field says whether its rows add up to its total (its total cell in red when not)
function ControllaTotaleCombinazione(ctl, last, hid, txt, cell, tot) {
  var ok = Math.abs(SommaRighe(ctl, txt, last) - tot) < 0.000001, c = $(ctl + '_' + cell);
  if ($(hid)) $(hid).value = ok ? 'true' : 'false';
  if (c) c.style.color = ok ? '' : 'red';
}
// Conferma only once every account adds up
function ControllaCombinazioni(ctl, hids) { var ok = true; hids.split(',').forEach(function (h) { if (h && $(h) && $(h).value != 'true') ok = false; }); if ($(ctl + '_ButtonConferma')) $(ctl + '_ButtonConferma').disabled = !ok; }
// 001 row price: the price less discounts 1-9 into cell (times the sale UM factor um, when given); with a list value, whether
// the price less all discounts (NC too) keeps to it: green or red label, hidden 'true'/'false'
function CalcolaValoreRiga(pr, s1, s2, s3, s4, s5, s6, s7, s8, s9, snc, cell, d, listino, verde, rosso, hid, um) {
  var v = NumeroTesto($(pr) ? $(pr).value : 0);
  [s1, s2, s3, s4, s5, s6, s7, s8, s9].forEach(function (s) { if ($(s)) v -= v * NumeroTesto($(s).value) / 100; });
  if ($(cell)) $(cell).innerHTML = TestoNumero(v * (um == null ? 1 : NumeroTesto(um)), d);
  if (!listino || !$(verde) || !$(rosso)) return;
  var ok = TestoNumero(v - v * NumeroTesto($(snc) ? $(snc).value : 0) / 100, d) == TestoNumero(listino, d);
  $(verde).style.display = ok ? '' : 'none'; $(rosso).style.display = ok ? 'none' : '';
  if ($(hid)) $(hid).value = ok ? 'true' : 'false';
}
// checkboxes of one table ticked one at a time
function CheckboxAsRadio(el, tid) { var t = $(tid); if (!t || !el.checked) return; var c = t.querySelectorAll('input[type=checkbox]'); for (var i = 0; i < c.length; i++) if (c[i] != el && c[i].id != el.id) c[i].checked = false; }
// 020 date selector <ctl>_<id> enabled (on) or not
function EnableDisableSelData(ctl, id, on) { ['_Giorno', '_Mese', '_Anno', '_BtnClear', '_BtnCurrDate', '_Picker'].forEach(function (p) { if ($(ctl + '_' + id + p)) $(ctl + '_' + id + p).disabled = !on; }); }
// the window with that id destroyed
function DestroyWindow(id) { if ($(id) && $(id).win) $(id).win.destroy(); }
// quantity / capacity into cell
function CalcolaRapporto(cap, q, cell, d) { var n = NumeroTesto($(q).value); if ($(cell) && n) $(cell).innerHTML = TestoNumero(NumeroTesto(cap) / n, d); }
// theoretical weight: unit weight (kg) times the quantity
function CalcoloPesoTeoricoOrdProd(peso, q, p, d) { if ($(p)) $(p).value = TestoNumero(NumeroTesto(peso) * NumeroTesto($(q).value), d); }
function SommaValoreText(a, b, cell) { if ($(cell)) $(cell).innerHTML = NumeroTesto($(a).value) + NumeroTesto($(b).value); }
// decimal hours as HH:mm into <ctl>_<cell>
function calcHHmmFromHour(ctl, txt, cell) { var h = NumeroTesto($(ctl + '_' + txt).value), c = $(ctl + '_' + cell); if (c) c.innerHTML = PadLeftNumber(Math.floor(h), 2) + ':' + PadLeftNumber(Math.floor((h * 60) % 60), 2); }
// the open rows of a variants window: hidden field holds "1,2,3"
function CostruisciHiddenRighe(hid, on, r) { var h = $(hid); if (!h) return; var l = (h.value || '').split(',').filter(function (x) { return x != '' && x != r; }); if (on) l.push(r); h.value = l.join(','); }
// the pallet search of a label row: open only when its action is 'use'
function AttivaPopUpPalletID(drop, pop) { var off = $(drop).value != 'use'; DisabilitaPopUp(pop, off); if (off) PulisciPopUp(pop); }
// a recording's quantity (field <id>, found by the end of its id), rounded to its decimals and confirmed by the operator with the product's data; emptied if not
function ControlloQuantitaRilevata(id, desc, d1, um, gen, d2, d3, jde, dec, desc2) {
  var t = $(id) || document.querySelector('[id$="_' + id + '"]'); if (!t || t.value === '') return;
  t.value = TestoNumero(NumeroTesto(t.value), +dec);
  var p = [gen, jde, desc, desc2].filter(function (x) { return x; }).join(' - ');
  if (!confirm(p + ': ' + t.value + ' ' + um + ' ?')) t.value = '';
}
// a quantity in the other unit: divided or multiplied by the unit's coefficient
function dividiValori(da, k, a, d) { if ($(a)) $(a).value = TestoNumero(NumeroTesto($(da).value) / k, d); }
function moltiplicaValori(da, k, a, d) { if ($(a)) $(a).value = TestoNumero(NumeroTesto($(da).value) * k, d); }
// lots' drop-downs <prefix>0, 1, ...: a lot chosen in one is not offered by the others
function ChangeDropDownList(pre, id) {
  var l = [], i, k;
  for (i = 0; $(pre + i); i++) l.push($(pre + i));
  l.forEach(function (d) { for (k = 0; k < d.options.length; k++) { var v = d.options[k].value; d.options[k].disabled = v != '-1' && l.some(function (x) { return x != d && x.value == v; }); } });
}
// 006 planning board: a programme's new quantity on its item (attribute qta, the quantity at the end of its description, its last cell)
function CambiaDescULSingolo(id, q) {
  var l = $(id); if (!l) return;
  l.setAttribute('qta', q); if (l.getAttribute('descordine')) l.setAttribute('descordine', l.getAttribute('descordine').replace(/-[^-]*$/, '-' + q));
  var c = l.getElementsByTagName('td'); if (c.length) c[c.length - 1].innerHTML = q;
}
// a list dragged on (sortable's receive) or from (stop): its hidden field, at its place among campi as the list among liste, takes
// the keys of its items (id ..._Carico<key>-<sequence>) in their order, which the save button posts
function SpostaProgrammazioneOrdine(ul, li, liste, campi) {
  var c = $(campi.split(',')[liste.split(',').indexOf(ul)]), l = $(ul); if (!c || !l) return;
  c.value = Array.prototype.filter.call(l.getElementsByTagName('li'), function (x) { return /_Carico/.test(x.id); }).map(function (x) { return x.id.replace(/^.*_Carico/, ''); }).join(',');
}
// a programme dropped on the suspended list shows its cells (order, date, product, quantity), on a day its product and quantity
function CambiaDescUL(dove, li, sospesi, giorni) {
  var l = $(li); if (!l) return;
  var d = (l.getAttribute('descordine') || '').split('-'), p = l.getAttribute('prodotto') || '', q = l.getAttribute('qta') || '';
  if (dove != 'sospesi') { l.textContent = ' ' + p + ' Qta: ' + q; return; }
  l.innerHTML = '<table width="100%"><tr><td width="15%"></td><td width="20%" align="center"></td><td width="45%" style="padding-left:10px"></td><td width="20%" align="right"></td></tr></table>';
  var c = l.getElementsByTagName('td'); [d[0], d[1], p, q].forEach(function (v, i) { c[i].textContent = v || ''; });
}
// false for a programme that may not move (its id among fermi) or a day list (..._<plant>_Data<yyyyMMdd>) of a plant that
// its allowed plants (impiantiaut, when given) leave out or its excluded plants (impiantiescl) name
function ControllaValiditaSpostamento(ul, li, fermi) {
  if ((',' + fermi + ',').indexOf(',' + li + ',') >= 0) return false;
  var l = $(li), pre = '_' + (ul || '').replace(/_Data\d{8}$/, ''); if (!l || pre == '_' + ul) return true;
  var su = function (a) { return (l.getAttribute(a) || '').split(/[\s,;]+/).filter(function (x) { return x; }); };
  var ha = function (a) { return su(a).some(function (x) { return pre.endsWith('_' + x); }); };
  return (su('impiantiaut').length == 0 || ha('impiantiaut')) && !ha('impiantiescl');
}
