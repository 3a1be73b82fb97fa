// Client functions of the production scheduling (006 SchedulazioneProduzione, page 11). The page hands IniziaGestioneSchedulazione
// its state (StatoSched as JSON): Giorni (the days shown), Pause, Effi (the plant's efficiency in % from day DataDa), Programmati
// (the plant's programmes: Inizio in minutes from midnight of the first day shown, Durata in working minutes net of pauses, of the
// efficiency and of the setup time). The chart draws them on the days' hours; in edit mode a programme is dragged to another hour.
// The toolbar posts the state back as infosched: finalizzaDati() gives each programme its Durata on the clock (Inizio + Durata = end).
var ProdSched = {};
function IniziaGestioneSchedulazione(id, cont, ore, info, coeff, modifica, ultimo) {
  var c = $(id + '_' + cont); if (!c) return;
  c.infoSched = info;
  ProdSched = { id: id, c: id + '_' + cont, ore: +ore || 24, coeff: coeff, modifica: modifica, ultimo: ultimo };
  ProdSchedDisegna();
}
function ProdSchedInfo() { var c = $(ProdSched.c); return c ? c.infoSched : null; }
function RealJSONStringify(o, r) { return JSON.stringify(o, r); }
// the read-only values the server works out again (programme id II, the days' and pauses' dates, total hours) are not posted
function JSONStringProdReplacer(k, v) { return ['II', 'ObjData', 'InizioObj', 'FineObj', 'OreTotali'].indexOf(k) >= 0 ? undefined : v; }
// minutes on the clock from Inizio that Durata working minutes (plus Attr minutes of setup) take: pauses are skipped, each
// day's minutes count by the plant's efficiency then, as the server reckons Durata from a programme's start and end
function ProdSchedCalcolaDurataEffettiva(info, inizio, durata, attr) {
  var resto = +durata + (+attr || 0), t = +inizio, pause = 0, g = info.Giorni, i, k, p, d, c, m, fine, pausa, tratto;
  while (resto > 0 && Math.floor(t / 1440) < g.length) {
    d = g[Math.floor(t / 1440)]; m = t % 1440; fine = 1440; pausa = false; c = 1;
    for (k = 0; k < (info.Effi || []).length; k++) if (info.Effi[k].DataDa <= d.Data) c = info.Effi[k].Eff / 100;
    for (k = 0; k < (info.Pause || []).length; k++) {
      p = info.Pause[k]; if (d.Data < p.DataDa || d.Data > p.DataA) continue;
      if (m >= p.Inizio && m < p.Fine) { pausa = true; fine = Math.min(fine, p.Fine); } else if (p.Inizio > m) fine = Math.min(fine, p.Inizio);
    }
    tratto = fine - m;
    if (pausa || c <= 0) { pause += pausa ? tratto : 0; t += tratto; continue; }
    if (resto / c <= tratto) { t += resto / c; resto = 0; } else { t += tratto; resto -= tratto * c; }
  }
  return { totale: t + resto - inizio, pause: pause };
}
function ProdSchedTesto(s) { return String(s == null ? '' : s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/"/g, '&quot;'); }
function ProdSchedOre(min) { min = Math.round(min); return Math.floor(min / 60) + ':' + PadLeftNumber(min % 60, 2); }
// the programmes as bars over the days' hours, one row each, in the chart's body
function ProdSchedDisegna() {
  var info = ProdSchedInfo(), m = $(ProdSched.id + '_ProdScrollContMain'), b = $(ProdSched.id + '_ProdSchedBarre'), h = '', i, p, d, r = (window.Resources && Resources.Dictionary) || {};
  if (!info || !m || !info.Giorni || !info.Giorni.length) return;
  var tot = info.Giorni.length * 1440, alto = info.Programmati.length * 24 + 4, t = (m.querySelector && m.querySelector('.ProdIntermedioMain')) || m, bg = m.querySelector ? m.querySelector('.TabellaBG') : null;
  if (!b) { b = document.createElement('div'); b.id = ProdSched.id + '_ProdSchedBarre'; t.appendChild(b); }
  t.style.position = 'relative'; t.style.minHeight = alto + 'px'; if (bg) bg.style.height = alto + 'px';
  b.style.position = 'absolute'; b.style.top = '0'; b.style.left = '0'; b.style.width = '100%'; b.style.height = alto + 'px';
  b.ondragover = ProdSched.modifica ? function (ev) { ev.preventDefault(); } : null; b.ondrop = ProdSched.modifica ? ProdSchedLascia : null;
  ProdRicalcolaDimensioni(ProdSched.c, '', '', ProdSched.ore);
  for (i = 0; i < info.Programmati.length; i++) {
    p = info.Programmati[i]; d = ProdSchedCalcolaDurataEffettiva(info, p.Inizio, p.Durata, p.CalcolaAttrezzaggio ? p.TempoAttrezzaggio : 0);
    h += '<div class="ProdSchedProg' + (p.InCorso ? ' InCorso' : '') + (p.Modificabile ? '' : ' NonModificabile') + '" dt-key="' + p.ChiaveOrdine + '"'
      + ' title="' + ProdSchedTesto(p.NumeroOrdine + ' - ' + p.Prodotto + ' (' + p.Quantita + ')\n' + (r.totaletempo || 'totaletempo') + ': ' + ProdSchedOre(d.totale) + '\n' + (r.pausa || 'pausa') + ': ' + ProdSchedOre(d.pause)) + '"'
      + ' style="position:absolute;box-sizing:border-box;overflow:hidden;white-space:nowrap;height:20px;top:' + (i * 24 + 2) + 'px;left:' + (p.Inizio / tot * 100) + '%;width:' + (d.totale / tot * 100) + '%;background:' + (p.InCorso ? '#fc6' : '#9cf') + ';border:1px solid #369;font-size:11px"'
      + (ProdSched.modifica && p.Modificabile ? ' draggable="true" ondragstart="event.dataTransfer.setData(\'text\', \'' + p.II + '\');"' : '') + '>'
      + ProdSchedTesto(p.NumeroOrdine + ' ' + p.Prodotto) + '</div>';
  }
  b.innerHTML = h;
}
// the hour under the dropped programme, in quarters of an hour
function ProdSchedLascia(ev) {
  ev.preventDefault();
  var info = ProdSchedInfo(), r = this.getBoundingClientRect();
  ProdSchedSposta(ev.dataTransfer.getData('text'), Math.floor((ev.clientX - r.left) / r.width * info.Giorni.length * 96) * 15);
}
// programme ii (ChiaveFase_ChiaveProgramma) starts at minute inizio of the days shown
function ProdSchedSposta(ii, inizio) {
  var info = ProdSchedInfo(), i, p;
  for (i = 0; i < info.Programmati.length; i++) {
    p = info.Programmati[i]; if (p.II != ii || !p.Modificabile) continue;
    p.Inizio = Math.max(0, Math.min(Math.round(inizio), info.Giorni.length * 1440 - 15)); info.Modificato = true;
  }
  ProdSchedDisegna();
}
// the state to confirm: each programme's Durata on the clock
function finalizzaDati() {
  var info = JSON.parse(RealJSONStringify(ProdSchedInfo(), JSONStringProdReplacer));
  info.Programmati.forEach(function (p) { p.Durata = Math.round(ProdSchedCalcolaDurataEffettiva(info, p.Inizio, p.Durata, p.CalcolaAttrezzaggio ? p.TempoAttrezzaggio : 0).totale); });
  return info;
}
// the hours per screen (slider): the hours header and the body (with the bars) are as wide as the days shown over that many hours
function ProdRicalcolaDimensioni(cont, calend, daprog, ore) {
  var c = $(cont), info = c ? c.infoSched : null, w, k, e;
  if (!info || !info.Giorni) return;
  ProdSched.ore = +ore || 24; w = (info.Giorni.length * 24 / ProdSched.ore * 100) + '%';
  e = c.querySelectorAll ? c.querySelectorAll('.HeaderTableSched, .ProdIntermedioMain') : [];
  for (k = 0; k < e.length; k++) e[k].style.width = /TabellaBG/.test(e[k].className) ? '100%' : w;
}
// the date selectors (020 SelezionaData: fields <id>_Giorno, _Mese, _Anno)
function GetSelDataDate(id) { return new Date(+$(id + '_Anno').value, +$(id + '_Mese').value - 1, +$(id + '_Giorno').value, 12); }
function SetSelDataDate(id, d) { $(id + '_Giorno').value = PadLeftNumber(d.getDate(), 2); $(id + '_Mese').value = PadLeftNumber(d.getMonth() + 1, 2); $(id + '_Anno').value = d.getFullYear(); }
// a change of plant, or back to view mode, first asks (the second request) when the schedule holds changes not confirmed
function ProdSchedControllaEAggiorna(id, url, cont, urlControlla, contControlla) {
  var c = $(id + '_ContSched');
  if (c && c.infoSched && c.infoSched.Modificato) AjaxExecute(urlControlla, contControlla, 'POST'); else AjaxExecute(url, cont, 'POST');
}
function ProdSchedControllaEPassaVisualizza(id, url, cont, urlControlla, contControlla) { ProdSchedControllaEAggiorna(id, url, cont, urlControlla, contControlla); }
