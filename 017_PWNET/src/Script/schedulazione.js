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
  ProdSchedDisegna(); ProdSchedDisegnaDaProg();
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
  var ril = Object.keys(info.Rilevazioni || {}), tot = info.Giorni.length * 1440, alto = (info.Programmati.length + ril.length) * 24 + 4, t = (m.querySelector && m.querySelector('.ProdIntermedioMain')) || m, bg = m.querySelector ? m.querySelector('.TabellaBG') : null;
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
      + (ProdSched.modifica && p.Modificabile ? ' draggable="true" ondragstart="event.dataTransfer.setData(\'text\', \'' + p.II + '\');"' : '') + (ProdSched.modifica ? ' oncontextmenu="return ProdSchedSeleziona(\'' + p.II + '\', event);"' : '') + '>'
      + ProdSchedTesto(p.NumeroOrdine + ' ' + p.Prodotto) + '</div>';
    // in its row, grey as the recordings below, the programme's recordings outside its planned interval (AltreDate)
    (p.AltreDate || []).forEach(function (x) { h += ProdSchedBarraRil(p, x, i, tot); });
  }
  // below them a row for each phase's recordings not tied to the programmes shown (grey, fixed)
  ril.forEach(function (k, j) {
    info.Rilevazioni[k].Dati.forEach(function (x) { h += ProdSchedBarraRil(info.Rilevazioni[k], x, info.Programmati.length + j, tot); });
  });
  b.innerHTML = h; ProdSchedDisegnaProg();
}
// recording x (Inizio, Durata, Quantita) of order r as a grey bar in row riga of the chart
function ProdSchedBarraRil(r, x, riga, tot) {
  return '<div class="ProdSchedRil" title="' + ProdSchedTesto(r.NumeroOrdine + ' - ' + r.Prodotto + ' (' + x.Quantita + ')') + '" style="position:absolute;box-sizing:border-box;height:20px;top:'
    + (riga * 24 + 2) + 'px;left:' + (x.Inizio / tot * 100) + '%;width:' + (x.Durata / tot * 100) + '%;background:#ccc;border:1px solid #888"></div>';
}
// the hour under the dropped programme, in quarters of an hour
function ProdSchedLascia(ev) {
  ev.preventDefault();
  var info = ProdSchedInfo(), r = this.getBoundingClientRect();
  ProdSchedSposta(ev.dataTransfer.getData('text'), Math.floor((ev.clientX - r.left) / r.width * info.Giorni.length * 96) * 15);
}
// programme ii (ChiaveFase_ChiaveProgramma) starts at minute inizio of the days shown
function ProdSchedSposta(ii, inizio) {
  var info = ProdSchedInfo(), i, p, d = ProdSchedTrova(info.DaProgrammare, ii);
  if (!ProdSchedTrova(info.Programmati, ii) && d) { ProdSchedPosiziona(info, d, inizio); return; }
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
// the to-schedule column (DaProgrammare): a card (TemplateInfoDaProg) for each entry with a quantity left, dragged on the chart in
// edit mode (or its add icon: after the last programme); left = the phase's total less what is programmed (QtaPerFase by KUnicaQta)
function ProdSchedTrova(l, ii) { for (var i = 0; i < (l || []).length; i++) if ((l[i].II || l[i].ChiaveFase + '_' + l[i].ChiaveProgramma) == ii) return l[i]; return null; }
function ProdSchedResiduo(info, p) { var q = (info.QtaPerFase || {})[p.KUnicaQta]; return q ? q.QtaTotale - q.QtaGiaProg - q.QtaProgSched : p.Quantita; }
function ProdSchedImposta(d, sel, attr, v) { var e = d.querySelector(sel); if (e) { if (attr) e.setAttribute(attr, v); else if ('value' in e && e.tagName == 'INPUT') e.value = v; else e.textContent = v; } }
// a card of template t for entry p: its order (links), product, delivery date, quantity box and the quantity beside it
function ProdSchedScheda(t, p, classe, ii, qta, qtaOrd) {
  var d = document.createElement('div');
  d.className = classe; d.setAttribute('dt-ii', ii); d.appendChild(document.importNode(t.content, true));
  ProdSchedImposta(d, '.ProdIconaOrd', 'dt-ord', p.ChiaveOrdine); ProdSchedImposta(d, '.ContOrd', 'dt-key', p.ChiaveOrdine); ProdSchedImposta(d, '.CartelloAttenzione', 'dt-key', p.ChiaveOrdine);
  ProdSchedImposta(d, '.InfoAttr', 'dt-attr', p.Attrezzo || ''); ProdSchedImposta(d, '.ContOrd', '', p.NumeroOrdine); ProdSchedImposta(d, '.ContProd', '', p.Prodotto);
  ProdSchedImposta(d, '.QtaOrd', '', qtaOrd); ProdSchedImposta(d, '.InputQta', '', qta);
  ProdSchedImposta(d, '.ContDtOrd', '', p.DataConsRich ? String(p.DataConsRich).substr(8, 2) + '/' + String(p.DataConsRich).substr(5, 2) : '');
  return d;
}
// the programmes' column (TemplateInfoProg), a card each in the chart's order, then TemplateInfoRil for the recordings' rows: in edit
// mode a card's quantity box changes the quantity (and the duration with it), its coefficient box the same, its delete icon takes
// it off the chart (a stored one is deleted at Conferma and its quantity goes back to schedule; a proposal of a past programme closes
// that programme)
function ProdSchedDisegnaProg() {
  var info = ProdSchedInfo(), c = $(ProdSched.id + '_ProdScrollContSX'), t = document.getElementById('TemplateInfoProg');
  if (!info || !c || !t || !t.content) return;
  c.innerHTML = '';
  info.Programmati.forEach(function (p) {
    var d = ProdSchedScheda(t, p, 'ProdProg', p.II, p.Quantita, p.QuantitaTot), q = d.querySelector('.InputQta'), k = d.querySelector('.InputCoef'), x = d.querySelector('.ButtonDelete'), l = d.querySelector('.CartelloAttenzione');
    if (l && !p.ListaCollegata) l.style.display = 'none';
    if (q) q.disabled = !ProdSched.modifica || !p.Modificabile || p.InCorso;
    if (q && !q.disabled) q.onchange = function () { ProdSchedQuantita(info, p, +String(q.value).replace(',', '.')); };
    if (k) { k.value = ProdSchedCoeff(p); k.disabled = !ProdSched.modifica || !p.Modificabile || p.InCorso; }
    if (k && !k.disabled) k.onchange = function () { ProdSchedCoefficiente(info, p, +String(k.value).replace(',', '.')); };
    if (x) x.style.display = ProdSched.modifica && p.Modificabile && !p.InCorso ? '' : 'none';
    if (x) x.onclick = function () { ProdSchedElimina(info, p); };
    c.appendChild(d);
  });
  t = document.getElementById('TemplateInfoRil');
  if (t && t.content) Object.keys(info.Rilevazioni || {}).forEach(function (k) {
    var r = info.Rilevazioni[k];
    c.appendChild(ProdSchedScheda(t, r, 'ProdRil', k, '', r.Dati.reduce(function (a, x) { return a + x.Quantita; }, 0)));
  });
}
function ProdSchedQuantita(info, p, q) {
  var f = (info.QtaPerFase || {})[p.KUnicaQta];
  if (!(q > 0)) return;
  if (f) f.QtaProgSched += q - p.Quantita;
  p.Durata = p.Durata * q / p.Quantita; p.Quantita = q; info.Modificato = true;
  ProdSchedDaRiprogrammare(info, p); ProdSchedDisegna(); ProdSchedDisegnaDaProg();
}
// the coefficient box (the page's kind, ProdSched.coeff): the programme's operators, or its efficiency in % (Efficienza 1 = 100%);
// the server reckons a duration as unit time / operators * quantity / efficiency, so a new value v scales it by the old one over v
function ProdSchedCoeff(p) { return ProdSched.coeff == 'effi' ? p.Efficienza * 100 : p.NumeroOperai; }
function ProdSchedImpostaCoeff(p, v) { if (ProdSched.coeff == 'effi') p.Efficienza = v / 100; else p.NumeroOperai = v; }
function ProdSchedCoefficiente(info, p, v) {
  if (!(v > 0)) return;
  p.Durata = p.Durata * ProdSchedCoeff(p) / v; ProdSchedImpostaCoeff(p, v); info.Modificato = true;
  ProdSchedDisegna();
}
// what a programme gives back goes to the to-schedule column under its key 0, as the server puts it there
function ProdSchedDaRiprogrammare(info, p) {
  var n;
  if (info.DaProgrammare.some(function (x) { return x.KUnicaQta == p.KUnicaQta; })) return;
  n = JSON.parse(JSON.stringify(p)); n.ChiaveProgramma = 0; n.II = n.ChiaveFase + '_0'; info.DaProgrammare.push(n);
}
function ProdSchedElimina(info, p) {
  var f = (info.QtaPerFase || {})[p.KUnicaQta];
  info.Programmati.splice(info.Programmati.indexOf(p), 1); info.Modificato = true;
  if (f) f.QtaProgSched -= p.Quantita;
  if (p.ChiaveProgramma > 0) info.ProgrammiEliminati.push(p.ChiaveProgramma);
  else if (info.ProgrammiRiprogProposti.indexOf(p.ChiaveProgrammaOrigine) >= 0) info.ProgrammiRiprogPropostiEliminati.push(p.ChiaveProgrammaOrigine);
  ProdSchedDaRiprogrammare(info, p); ProdSchedDisegna(); ProdSchedDisegnaDaProg();
}
function ProdSchedDisegnaDaProg() {
  var info = ProdSchedInfo(), c = $(ProdSched.id + '_ProdScrollContDaProg'), t = document.getElementById('TemplateInfoDaProg'), f = $(ProdSched.id + '_TextFiltro');
  if (!info || !c || !t || !t.content) return;
  c.innerHTML = '';
  (info.DaProgrammare || []).forEach(function (p) {
    var r = ProdSchedResiduo(info, p), ii = p.ChiaveFase + '_' + p.ChiaveProgramma, d;
    if (r <= 0) return;
    d = ProdSchedScheda(t, p, 'ProdDaProg', ii, r, r);
    d.setAttribute('dt-testo', [p.NumeroOrdine, p.Prodotto, p.NumeroOrdVen, p.ClienteOrdVen].join(' ').toLowerCase());
    if (ProdSched.modifica) {
      d.draggable = true; d.ondragstart = function (ev) { ev.dataTransfer.setData('text', ii); };
      var a = d.querySelector('.ButtonAdd'); if (a) a.onclick = function () { ProdSchedSposta(ii, ProdSchedDopoUltimo(info)); };
    }
    c.appendChild(d);
  });
  if (f) ProdFiltraDaProg(f.value);
}
// where the add icon places an entry: after the last programme, from the start of work today at the earliest (as the server's proposals)
function ProdSchedDopoUltimo(info) {
  var t = new Date(), oggi = t.getFullYear() * 10000 + (t.getMonth() + 1) * 100 + t.getDate(), v = 0, k;
  for (k = 0; k < info.Giorni.length; k++) if (info.Giorni[k].Data == oggi) v = k * 1440 + info.Giorni[k].Inizio;
  info.Programmati.forEach(function (x) { v = Math.max(v, ProdSchedFine(info, x)); });
  return v;
}
// the filter box: the cards whose order, product or customer hold the text
function ProdFiltraDaProg(v) {
  var c = $(ProdSched.id + '_ProdScrollContDaProg'), e = c && c.querySelectorAll ? c.querySelectorAll('.ProdDaProg') : [], k;
  v = String(v || '').toLowerCase();
  for (k = 0; k < e.length; k++) e[k].style.display = e[k].getAttribute('dt-testo').indexOf(v) >= 0 ? '' : 'none';
}
// a new programme of entry p (a negative key, as the server's proposals: inserted at Conferma), of quantity q, durata working minutes
function ProdSchedNuovo(info, p, q, durata) {
  var n = JSON.parse(JSON.stringify(p)), k = Math.min.apply(null, [0].concat(info.Programmati.map(function (x) { return x.ChiaveProgramma; }))) - 1;
  n.ChiaveProgramma = k; n.II = n.ChiaveFase + '_' + k; n.Quantita = q; n.Durata = durata; n.QuantitaProgOrigine = 0; n.AltreDate = [];
  n.Avanzamento = 0; n.InCorso = false; n.Modificabile = true; n.QuantitaProdotta = 0; n.MinutiProd = 0; n.ListaCollegata = false;
  return n;
}
// entry p of the to-schedule column placed at minute inizio: its quantity (the card's box, else what is left), its coefficient (the
// card's box, else the entry's), its duration as the server proposes one (unit time / operators * quantity / efficiency in quarters
// of an hour, 60 with no unit time, less the setup)
function ProdSchedPosiziona(info, p, inizio) {
  var r = ProdSchedResiduo(info, p), c = $(ProdSched.id + '_ProdScrollContDaProg'), s = '[dt-ii="' + p.ChiaveFase + '_' + p.ChiaveProgramma + '"] ', b = c && c.querySelector ? c.querySelector(s + '.InputQta') : null, k = b ? c.querySelector(s + '.InputCoef') : null;
  var q = b && +String(b.value).replace(',', '.') > 0 ? +String(b.value).replace(',', '.') : r, d = 60, v = k ? +String(k.value).replace(',', '.') : 0;
  if (q <= 0 || !ProdSched.modifica) return;
  var n = ProdSchedNuovo(info, p, q, d);
  if (v > 0) ProdSchedImpostaCoeff(n, v);
  if (p.TempoUnitario > 0) d = Math.round(Math.max(p.TempoUnitario / n.NumeroOperai * q / n.Efficienza * 60, 15) / 15) * 15;
  if (p.TempoAttrezzaggio > 0) d = Math.max(15, d - p.TempoAttrezzaggio);
  n.Durata = d;
  n.Inizio = Math.max(0, Math.min(Math.round(inizio), info.Giorni.length * 1440 - 15));
  info.Programmati.push(n); info.Modificato = true;
  if (info.QtaPerFase && info.QtaPerFase[p.KUnicaQta]) info.QtaPerFase[p.KUnicaQta].QtaProgSched += q;
  ProdSchedDisegna(); ProdSchedDisegnaDaProg();
}
// the day's efficiency box: that day's efficiency (an entry from that day; the next day shown keeps the one it had)
function ProdSchedEff(info, data) { var v = 100; (info.Effi || []).forEach(function (e) { if (e.DataDa <= data) v = e.Eff; }); return v; }
function ProdSchedAggiornaEfficienza(cont, data, val) {
  var c = $(cont), info = c ? c.infoSched : null, e, i, x;
  if (!info || String(val) === '' || isNaN(+val)) return;
  e = info.Effi = info.Effi || [];
  for (i = 0; i < info.Giorni.length - 1; i++) if (info.Giorni[i].Data == data && !e.some(function (y) { return y.DataDa == info.Giorni[i + 1].Data; })) e.push({ Chiave: 0, DataDa: info.Giorni[i + 1].Data, Eff: ProdSchedEff(info, info.Giorni[i + 1].Data) });
  x = e.filter(function (y) { return y.DataDa == data; })[0];
  if (x) x.Eff = +val; else e.push({ Chiave: 0, DataDa: +data, Eff: +val });
  e.sort(function (a, b) { return a.DataDa - b.DataDa; }); info.Modificato = true;
  ProdSchedDisegna();
}
// the menu (Dividi, Riallinea) of the programme right-clicked on the chart: the page's hidden button opens it, at the mouse
function ProdSchedSeleziona(ii, ev) {
  var b = $(ProdSched.id + '_ButtonNull'), m = $(ProdSched.id + '_Menu');
  ProdSched.sel = ii; if (b) b.click();
  if (m && ev) { m.style.left = ev.clientX + 'px'; m.style.top = ev.clientY + 'px'; }
  return false;
}
function ProdSchedFine(info, p) { return p.Inizio + Math.round(ProdSchedCalcolaDurataEffettiva(info, p.Inizio, p.Durata, p.CalcolaAttrezzaggio ? p.TempoAttrezzaggio : 0).totale); }
// Dividi: the programme in two halves of its quantity and duration, the second a new programme right after the first (no new setup)
function ProdDividiSched() {
  var info = ProdSchedInfo(), p = info ? ProdSchedTrova(info.Programmati, ProdSched.sel) : null, q, n;
  if (!p || !p.Modificabile || p.InCorso || (q = Math.floor(p.Quantita / 2)) <= 0) return;
  n = ProdSchedNuovo(info, p, q, p.Durata * q / p.Quantita);
  p.Quantita -= q; p.Durata -= n.Durata;
  n.CalcolaAttrezzaggio = false; n.Inizio = Math.min(ProdSchedFine(info, p), info.Giorni.length * 1440 - 15);
  info.Programmati.push(n); info.Modificato = true;
  ProdSchedDisegna();
}
// Riallinea: from the programme chosen (else the first) on, each programme that can move starts where the one before it ends
function ProdRiallineaSched() {
  var info = ProdSchedInfo(), l, fine = null, k, p;
  if (!info) return;
  l = info.Programmati.slice().sort(function (a, b) { return a.Inizio - b.Inizio; });
  for (k = 0; k < l.length; k++) {
    p = l[k];
    if (fine === null && ProdSched.sel && p.II != ProdSched.sel) continue;
    if (fine !== null && p.Modificabile && !p.InCorso && p.Inizio != fine) { p.Inizio = fine; info.Modificato = true; }
    fine = ProdSchedFine(info, p);
  }
  ProdSchedDisegna();
}
// the hours slider: the value goes to the closest of its marks (datalist), whose label is shown
function ProdSchedSegno(el) {
  var l = el.list || $(el.getAttribute('list')), o = l ? l.getElementsByTagName('option') : [], b = null, k;
  for (k = 0; k < o.length; k++) if (b === null || Math.abs(o[k].value - el.value) < Math.abs(b.value - el.value)) b = o[k];
  return b;
}
function snapRangeToClosestValue(el) { var b = ProdSchedSegno(el); if (b) el.value = b.value; }
function GetRangeClosestValueDesc(el) { var b = ProdSchedSegno(el); return b ? b.textContent : el.value + ' h'; }
