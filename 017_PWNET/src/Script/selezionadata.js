// Client functions of the date selector (020 SelezionaData): fields <id>_Giorno, _Mese, _Anno in table <id>_Table, its calendar
// (the picker button loads it into a container).
// on leaving a field: day and month on two digits (at most 31 and 12), a year of two digits in 2000s; the clear button shows once a value is in
function CompilingCheck(tipo, el, tab) {
  var v = String(el.value || '').replace(/[^0-9]/g, ''), id = tab.replace(/_Table$/, ''), c = $(id + '_CellClear'), o = $(id + '_CellCurrDate');
  if (v !== '') v = tipo == 'year' ? (v.length <= 2 ? String(2000 + +v) : v) : PadLeftNumber(Math.max(1, Math.min(+v, tipo == 'day' ? 31 : 12)), 2);
  el.value = v;
  if (v !== '' && c && o) { c.style.display = 'table-cell'; o.style.display = 'none'; }
}
// the calendar's container under (or, vert, beside) the selector
function PosizioneContainerDataPicker(id, cont, scroll, vert, oriz) {
  var t = $(id + '_Table'), d = $(cont); if (!t || !d) return;
  d.style.position = 'absolute'; d.style.zIndex = 1000;
  d.style.left = (vert == 'True' ? t.offsetLeft + t.offsetWidth : t.offsetLeft) + 'px';
  d.style.top = (vert == 'True' ? t.offsetTop : t.offsetTop + t.offsetHeight) + 'px';
  d.style.display = '';
}
// a calendar day clicked: its day, month and year (unpadded) into the selector's fields
function SelectCalendarDay(id, cell, y, m, d) { $(id + '_Giorno').value = d; $(id + '_Mese').value = m; $(id + '_Anno').value = y; }
// the selector <ctl>_<id> emptied
function PulisciSelData(ctl, id) { ['_Giorno', '_Mese', '_Anno'].forEach(function (p) { if ($(ctl + '_' + id + p)) $(ctl + '_' + id + p).value = ''; }); }
