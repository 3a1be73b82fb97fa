-- One company. No licence row (pw_app_att stays empty: the licence check refuses).
INSERT IGNORE INTO an_aziende (CODICE, DESCRIZIONE, ALIAS, VALUTA, NAZIONE) VALUES ('01', 'Azienda di prova', 'AZ01', 'EUR', 'IT');
-- 017 PWNET: the company's databases (all the one database pwnet; strings written by TelnoVan.CryptData), its document archive folder (start.sh makes it), one user, its access.
UPDATE an_aziende SET GRUPPO = 'GRP01', NUMMAXSCHEDE = 10, PWARCHIVIOPATH = '/srv/pwnet/Archivio',
  DB = '058124093130087128045139059115094125075090042056059136077127081130069115069071113100132085130043067030075024070022072020075031108081144084051061039060040073052113098115078117093123037136093136073144029115073090071100131096115100075062137080081090141086125090085051140086135079100071038071',
  DB2 = '058124093130087128045139059115094125075090042056059136077127081130069115069071113100132085130043067030075024070022072020075031108081144084051061039060040073052113098115078117093123037136093136073144029115073090071100131096115100075062137080081090141086125090085051140086135079100071038071',
  GLOBAL = '058124093130087128045139059115094125075090042056059136077127081130069115069071113100132085130043067030075024070022072020075031108081144084051061039060040073052113098115078117093123037136093136073144029115073090071100131096115100075062137080081090141086125090085051140086135079100071038071',
  DBARCHIVIO = '058124093130087128045139059115094125075090042056059136077127081130069115069071113100132085130043067030075024070022072020075031108081144084051061039060040073052113098115078117093123037136093136073144029115073090071100131096115100075062137080081090141086125090085051140086135079100071038071'
  WHERE CODICE = '01';
-- user pwnet, password pwnet: PWPasswordManager.EncryptPWD with the weekday of DATAPASSWORD (20240101, a Monday); never expires (GIORNIVALIDITAPASSWORD 0)
INSERT IGNORE INTO an_utenti (CODICE, UTENTE, NOME, COGNOME, PASSWORD, DATAPASSWORD, LINGUA, GIORNIVALIDITAPASSWORD, CULTUREINFO, GRUPPOAZIENDE)
  VALUES ('pwnet', 'pwnet', 'Utente', 'PWNET', 'HMOJ77EozTCOmUXJhxF3y8QAdxtRuPZnz56FKl3RZgA=', 20240101, 'IT', 0, 'it-IT', 'GRP01');
INSERT IGNORE INTO an_utenti_pwhist (ID, CODICE, UTENTE, PASSWORD, DATAPASSWORD)
  VALUES (1, 'pwnet', 'pwnet', 'HMOJ77EozTCOmUXJhxF3y8QAdxtRuPZnz56FKl3RZgA=', 20240101);
INSERT IGNORE INTO an_grupaziende (CODICE, DESCRIZIONE) VALUES ('GRP01', 'Gruppo aziende di prova');
INSERT IGNORE INTO an_gruppi (CODICE, DESCRIZIONE, GRUPPOAZIENDE) VALUES ('AMMINISTRAZIONE', 'Amministrazione', 'GRP01');
INSERT IGNORE INTO pw_accessi (CHIAVE, UTENTE, AZIENDA, GRUPPO, PROGRAMMA, TIMEOUT, PAGINA, PREDEFINITO, STATO)
  VALUES (1, 'pwnet', '01', 'AMMINISTRAZIONE', 'DESKTOP', 500, 1, 1, '');
INSERT IGNORE INTO pw_dashboard_tab (CHIAVE, DESCRIZIONE, ORDINE, UTENTE, GRUPPO, COLONNE, RIGHE, DITTA)
  VALUES (1, 'Desktop', 0, 'pwnet', 'AMMINISTRAZIONE', 10, 4, '01');
INSERT IGNORE INTO pw_notifiche (DITTA, CHIAVE, PROGRAMMAORIGINE, TITOLONOTIFICA, DESCNOTIFICA, UTENTENOTIFICA, DATAORANOTIFICA,
  DATAORANOTIFICAORIGINALE, DATACREAZIONE, USERCREAZIONE, MOSTRATA)
  VALUES ('01', 1, 'PWNET', 'Benvenuto', 'Prima notifica di prova', 'pwnet', CURRENT_TIMESTAMP, CURRENT_TIMESTAMP, CURRENT_TIMESTAMP, 'pwnet', 1);
-- 006 GestioneOrdiniProduzione: one page configuration row per screen
DELETE FROM an_app_conf WHERE PROGRAMMA = 'GestioneOrdiniProduzione';
INSERT INTO an_app_conf (PROGRAMMA, PAGINA, TITLE, TITLETAB, ASCX) VALUES
  ('GestioneOrdiniProduzione', 1, 'Ordini di produzione', 'Ordini produzione', 'Applications/GestioneOrdiniProduzione/Desktop.ascx'),
  ('GestioneOrdiniProduzione', 2, 'Operazioni ordine', 'Ordini produzione', 'Applications/GestioneOrdiniProduzione/OperazioniOrdine.ascx'),
  ('GestioneOrdiniProduzione', 3, 'Gestione montaggio', 'Montaggio', 'Applications/GestioneOrdiniProduzione/GestioneMontaggio.ascx'),
  ('GestioneOrdiniProduzione', 4, 'Gestione lavorazioni', 'Lavorazioni', 'Applications/GestioneOrdiniProduzione/GestioneLavorazioni.ascx'),
  ('GestioneOrdiniProduzione', 5, 'Ricerca ordini di produzione', 'Ricerca ordini', 'Applications/GestioneOrdiniProduzione/RicercaOrdini.ascx'),
  ('GestioneOrdiniProduzione', 6, 'Scheda ordine di produzione', 'Scheda ordine', 'Applications/GestioneOrdiniProduzione/SchedaOrdine.ascx'),
  ('GestioneOrdiniProduzione', 7, 'Parametri macchine', 'Parametri macchine', 'Applications/GestioneOrdiniProduzione/AssegnaParametriMacchine.ascx'),
  ('GestioneOrdiniProduzione', 8, 'Programmazione produzione', 'Programmazione', 'Applications/GestioneOrdiniProduzione/ProgrammazioneProduzione.ascx'),
  ('GestioneOrdiniProduzione', 9, 'Programmazione produzione', 'Programmazione', 'Applications/GestioneOrdiniProduzione/Melrotro_ProgProd.ascx'),
  ('GestioneOrdiniProduzione', 10, 'Gestione MES', 'MES', 'Applications/GestioneOrdiniProduzione/GestioneMES.ascx'),
  ('GestioneOrdiniProduzione', 11, 'Schedulazione produzione', 'Schedulazione', 'Applications/GestioneOrdiniProduzione/SchedulazioneProduzione.ascx'),
  ('GestioneOrdiniProduzione', 12, 'Ore commesse', 'Ore commesse', 'Applications/GestioneOrdiniProduzione/GestioneOreCommesse.ascx'),
  ('GestioneOrdiniProduzione', 13, 'Ore commessa', 'Ore commessa', 'Applications/GestioneOrdiniProduzione/OperazioniOreCommessa.ascx');
-- 001 GestioneFattureVendita: one page configuration row per screen
DELETE FROM an_app_conf WHERE PROGRAMMA = 'GestioneFattureVendita';
INSERT INTO an_app_conf (PROGRAMMA, PAGINA, TITLE, TITLETAB, ASCX) VALUES
  ('GestioneFattureVendita', 1, 'Fatture di vendita', 'Fatture vendita', 'Applications/GestioneFattureVendita/Desktop.ascx'),
  ('GestioneFattureVendita', 2, 'Righe da fatturare', 'Righe da fatturare', 'Applications/GestioneFattureVendita/IngressoAreaTransitoRigheFattura.ascx'),
  ('GestioneFattureVendita', 3, 'Operazioni fattura', 'Fatture vendita', 'Applications/GestioneFattureVendita/OperazioniFatture.ascx'),
  ('GestioneFattureVendita', 4, 'Area di transito righe fattura', 'Righe in transito', 'Applications/GestioneFattureVendita/AreaTransitoRigheFattura.ascx'),
  ('GestioneFattureVendita', 5, 'Ricerca fatture di vendita', 'Ricerca fatture', 'Applications/GestioneFattureVendita/RicercaFatture.ascx'),
  ('GestioneFattureVendita', 6, 'Scheda fattura di vendita', 'Scheda fattura', 'Applications/GestioneFattureVendita/SchedaFattura.ascx'),
  ('GestioneFattureVendita', 7, 'Ricerca righe fattura', 'Ricerca righe', 'Applications/GestioneFattureVendita/RicercaRigheFattura.ascx'),
  ('GestioneFattureVendita', 8, 'Ricerca fatture proforma', 'Ricerca proforma', 'Applications/GestioneFattureVendita/RicercaFattureProforma.ascx'),
  ('GestioneFattureVendita', 9, 'Scheda fattura proforma', 'Scheda proforma', 'Applications/GestioneFattureVendita/SchedaFatturaProforma.ascx'),
  ('GestioneFattureVendita', 10, 'Operazioni fattura proforma', 'Fatture proforma', 'Applications/GestioneFattureVendita/OperazioniFattureProforma.ascx'),
  ('GestioneFattureVendita', 11, 'Ricerca righe fattura proforma', 'Ricerca righe proforma', 'Applications/GestioneFattureVendita/RicercaRigheFatturaProforma.ascx');
-- 011 PopUpRicerca search popup, 019 RicercaAvanzataCodice code check and 020 SelezionaData date picker, reached through ExecuteAjax (app=..., page 1)
INSERT INTO an_app_conf (PROGRAMMA, PAGINA, TITLE, TITLETAB, ASCX)
  SELECT * FROM (SELECT 'PopupRicerca' P, 1 N, 'Ricerca' T, 'Ricerca' TT, 'Applications/PopUpRicerca/Popup.ascx' A UNION ALL
    SELECT 'RicercaAvanzataCodice', 1, 'Ricerca avanzata codice', 'Ricerca avanzata codice', 'Applications/RicercaAvanzataCodice/OperazioniRicercaAvanzataCodice.ascx' UNION ALL
    SELECT 'SelezionaData', 1, 'Seleziona data', 'Seleziona data', 'Applications/SelezionaData/DatePicker.ascx') R
  WHERE NOT EXISTS (SELECT 1 FROM an_app_conf C WHERE C.PROGRAMMA = R.P AND C.PAGINA = R.N AND COALESCE(C.ASCX,'') <> '');
-- 014 GestioneEtichette: one page configuration row per screen (GestioneEtichette and ConfStampa have no page in any URL: 3 and 7 here); the generic label type and type 1, which page 5's print writes
DELETE FROM an_app_conf WHERE PROGRAMMA = 'GestioneEtichette';
INSERT INTO an_app_conf (PROGRAMMA, PAGINA, TITLE, TITLETAB, ASCX) VALUES
  ('GestioneEtichette', 1, 'Ricerca etichette', 'Etichette', 'Applications/GestioneEtichette/RicercaEtichette.ascx'),
  ('GestioneEtichette', 2, 'Operazioni etichette', 'Etichette', 'Applications/GestioneEtichette/OperazioniEtichette.ascx'),
  ('GestioneEtichette', 3, 'Etichette riga documento', 'Etichette', 'Applications/GestioneEtichette/GestioneEtichette.ascx'),
  ('GestioneEtichette', 4, 'Etichette', 'Etichette', 'Applications/GestioneEtichette/Desktop.ascx'),
  ('GestioneEtichette', 5, 'Righe da stampare', 'Righe da stampare', 'Applications/GestioneEtichette/RicercaRigheDaStampare.ascx'),
  ('GestioneEtichette', 6, 'Configurazione etichette', 'Configurazione', 'Applications/GestioneEtichette/GestioneConfigurazioneEtichette.ascx'),
  ('GestioneEtichette', 7, 'Configurazione stampanti', 'Stampanti', 'Applications/GestioneEtichette/ConfStampa.ascx');
INSERT IGNORE INTO an_etichette (CODICE, DESCRIZIONE, NECESSITAPRODOTTO, SOGGETTOALOTTO, NECESSITAINTESTATARIO, NECESSITAPERIODO, MULTIPLA) VALUES (0, 'Etichetta generica', 'true', 'false', 'false', 'false', 0),
  (1, 'Etichetta neutra', 'true', 'false', 'false', 'false', 0);
-- 014 page 6's Excel export of the label configurations (report configetichette: title row ORDINE 0, then one column per field of pw_config_xstampa)
INSERT IGNORE INTO pw_report_xls (CHIAVELINGUA, NOMEREPORT, CAMPO, DESCRIZIONE, TIPO, ORDINE) VALUES (1400, 'configetichette', '', 'Configurazioni etichette', '', 0),
  (1401, 'configetichette', 'TIPOLOGIA', 'Tipologia', 'special', 1), (1402, 'configetichette', 'CAUSALE', 'Causale', 'testo', 2), (1403, 'configetichette', 'PRODOTTO', 'Prodotto', 'testo', 3),
  (1404, 'configetichette', 'ELEMENTO', 'Elemento', 'testo', 4), (1405, 'configetichette', 'FORMATO', 'Formato', 'testo', 5), (1406, 'configetichette', 'STAMPANTE', 'Stampante', 'testo', 6),
  (1407, 'configetichette', 'COPIE', 'Copie', 'testo', 7), (1408, 'configetichette', 'STATO', 'Stato', 'special', 8);
INSERT IGNORE INTO pw_report_xls_desc (CODICE, LINGUA, VALORE) VALUES (1400, 'IT', 'ConfigurazioniEtichette'), (1400, 'EN', 'LabelConfigurations'), (1401, 'EN', 'Type'), (1402, 'EN', 'Reason'),
  (1403, 'EN', 'Product'), (1404, 'EN', 'Element'), (1405, 'EN', 'Format'), (1406, 'EN', 'Printer'), (1407, 'EN', 'Copies'), (1408, 'EN', 'State');
-- 003 WebService: the mobile app the Access service logs in by default (no approval flow)
INSERT IGNORE INTO pw_app_info (CODICE, DESCRIZIONE, TIPOFLUSSO) VALUES ('PEGASOAPP', 'Pegaso App', 0);
-- the links of the access mails open the site's Access service (its port as start.sh's PWNET_PORT); their tokens' password is a local value
INSERT INTO pw_mobile_config (URLCONFERMAMOBILE, PWDCONFERMAMOBILE, MAXATTEMPTS) SELECT 'http://127.0.0.1:8080/Access.svc', 'pwnet-conferma-locale', 3 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_mobile_config);
-- the company's base unit of measure (the mobile access and handheld options require it) and that unit
INSERT IGNORE INTO an_aziende_param (DITTA, CODICE, VALORE) VALUES ('01', 'UMNUMERICA', 'NR');
INSERT INTO an_unitmisura (CODICE, DESCRIZIONE, DITTA) SELECT 'NR', 'Numero', '01' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM an_unitmisura WHERE CODICE = 'NR');
-- ticket/project states (STATOBASE 1 draft, 2 waiting, 3 in progress, 4 closed) and the generic default states row
INSERT INTO an_ticket_stati (CODICE, DESCRIZIONE, COLORE, STATOBASE, ORDINE, ESITO) SELECT * FROM (SELECT 'DEF' C, 'Definizione' D, '#C0C0C0' K, 1 B, 1 O, 0 E UNION ALL SELECT 'NUO', 'Nuovo', '#FFFFFF', 3, 2, 0 UNION ALL SELECT 'ASS', 'Assegnato', '#FFFF99', 3, 3, 0
  UNION ALL SELECT 'INC', 'In corso', '#99CCFF', 3, 4, 0 UNION ALL SELECT 'PAU', 'In attesa', '#FFCC99', 2, 5, 0 UNION ALL SELECT 'CHI', 'Chiuso', '#99FF99', 4, 6, 0
  UNION ALL SELECT 'CPO', 'Chiuso positivo', '#00CC00', 4, 7, 1 UNION ALL SELECT 'CNE', 'Chiuso negativo', '#FF6666', 4, 8, 2 UNION ALL SELECT 'RIA', 'Riaperto', '#99CCFF', 3, 9, 0) s
  WHERE NOT EXISTS (SELECT 1 FROM an_ticket_stati);
INSERT INTO an_ticket_stati_default (ARGOMENTO, TIPO, DEFINIZIONE, NUOVO, ASSEGNATO, PAUSA, INCORSO, CHIUSO, CHIUSOESITOPOS, CHIUSOESITONEG, RIAPERTO)
  SELECT '', '', 'DEF', 'NUO', 'ASS', 'PAU', 'INC', 'CHI', 'CPO', 'CNE', 'RIA' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM an_ticket_stati_default);
-- the company's nation as the numeric nation code the kernel reads (82: Italy), as for the customers, and that nation
UPDATE an_aziende SET NAZIONE = '82' WHERE CODICE = '01' AND NAZIONE = 'IT';
-- 003 MktPlatform: the supplier person types (natural person, legal person, private person with a tax code)
INSERT IGNORE INTO an_enti_pfg (CODICE, DESCRIZIONE) VALUES ('F', 'Persona fisica'), ('G', 'Persona giuridica'), ('P', 'Privato con codice fiscale');
-- 003 complaints: numbered RC/ and a yearly counter (pw_causcont RECL names the pw_confcodici DOC code)
INSERT INTO pw_causcont (CICLO, CODCAUSALE, TIPOCAUSALE, RECL, DITTA) SELECT 0, '', '', 'RECL', '01' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_causcont WHERE RECL <> '');
INSERT IGNORE INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE)
  VALUES ('01', 'DOC', 'RECL', 1, 'Reclami', 'V', 3, 'RC/', ''), ('01', 'DOC', 'RECL', 2, 'Reclami', 'NY', 5, 'CNTRECL', '');
INSERT INTO an_nazioni (CODICE, DESCRIZIONE, CODICEVALUTA, CODICELINGUA, ISO3166, PREFISSONAZIONE2, UE)
  SELECT '82', 'Italia', 'EUR', 'IT', 'IT', 'IT', 1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM an_nazioni WHERE CODICE = '82');
-- the company's print mode (the invoice and 006 prints print with the base layouts for BASE), its letterhead
INSERT IGNORE INTO an_aziende_param (DITTA, CODICE, VALORE) VALUES ('01', 'MODALITASTAMPA', 'BASE');
INSERT IGNORE INTO an_aziende_int (CODICE, RAGIONESOCIALE, RECAPITO1, PARTITAIVA) VALUES ('01', 'Azienda di prova', 'Via Roma 1, 20100 Milano', '01234567890');
-- the company's main warehouse (MAGAZZINOPRINCIPALE) and its address, the complaint label's arrival address
INSERT INTO an_magazzini (CODICE, DESCRIZIONE, TIPOMAGAZZINO, DITTA) SELECT 'SEDE', 'Magazzino sede', 'INT', '01' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM an_magazzini WHERE CODICE = 'SEDE');
INSERT IGNORE INTO an_aziende_param (DITTA, CODICE, VALORE) VALUES ('01', 'MAGAZZINOPRINCIPALE', 'SEDE');
INSERT IGNORE INTO an_maga_indi (CODICE, CODICEMAGAZZINO, DESCRIZIONE, INDIRIZZO, CIVICO, LOCALITA, PROVINCIA, CAP, NAZIONE, PREDEFINITO, NOTA, DITTA)
  VALUES (1, 'SEDE', 'Sede', 'Via Roma', '1', 'Milano', 'MI', '20100', '82', 'S', '', '01');
-- activity reports: the configuration of every operator (OPERATORE empty) and the mail template it names by default (RAPP)
INSERT INTO an_rapportini_conf (OPERATORE, DESCRIZIONE) SELECT '', 'Predefinita' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM an_rapportini_conf WHERE OPERATORE = '');
INSERT INTO pw_modmail_conf (CODICE, DESCRIZIONE, LINGUA, ATT_TEMP, OGGETTOMAIL, CORPOMAIL)
  SELECT 'RAPP', 'Rapportino di intervento', 'IT', 0, 'Rapportino di intervento', 'In allegato il rapportino di intervento.' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_modmail_conf WHERE CODICE = 'RAPP');
-- the access request's confirmation mail (PW_CONFERMA_MAIL, in Italian and in the English it falls back to): %provenienza% is the app,
-- %nome% the requester, %linkConferma% the link that confirms the address; sent from the site's sender through its SMTP server (web.config)
INSERT INTO pw_modmail_conf (CODICE, DESCRIZIONE, LINGUA, ATT_TEMP, OGGETTOMAIL, CORPOMAIL, MAILSENDER, SMTP, SMTPPORT)
  SELECT 'PW_CONFERMA_MAIL', 'Conferma indirizzo e-mail', 'IT', 0, '%provenienza%: conferma il tuo indirizzo e-mail',
  '<p>Ciao %nome%,</p><p>hai chiesto l''accesso a %provenienza%. Conferma il tuo indirizzo e-mail aprendo questo collegamento:</p><p><a href="%linkConferma%">%linkConferma%</a></p>',
  'pwnet@localhost', '127.0.0.1', 25 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_modmail_conf WHERE CODICE = 'PW_CONFERMA_MAIL' AND LINGUA = 'IT');
INSERT INTO pw_modmail_conf (CODICE, DESCRIZIONE, LINGUA, ATT_TEMP, OGGETTOMAIL, CORPOMAIL, MAILSENDER, SMTP, SMTPPORT)
  SELECT 'PW_CONFERMA_MAIL', 'E-mail address confirmation', 'EN', 0, '%provenienza%: confirm your e-mail address',
  '<p>Hello %nome%,</p><p>you asked for access to %provenienza%. Confirm your e-mail address by opening this link:</p><p><a href="%linkConferma%">%linkConferma%</a></p>',
  'pwnet@localhost', '127.0.0.1', 25 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_modmail_conf WHERE CODICE = 'PW_CONFERMA_MAIL' AND LINGUA = 'EN');
-- a customer portal's answer once the address is confirmed, when the VAT number the request names (%DISP%) is no customer's (PW_NO_CORRISP_PORTALE)
INSERT INTO pw_modmail_conf (CODICE, DESCRIZIONE, LINGUA, ATT_TEMP, OGGETTOMAIL, CORPOMAIL, MAILSENDER, SMTP, SMTPPORT)
  SELECT 'PW_NO_CORRISP_PORTALE', 'Richiesta portale senza cliente', 'IT', 0, '%provenienza%: richiesta di accesso non accolta',
  '<p>La partita IVA %DISP% della tua richiesta di accesso a %provenienza% non corrisponde a nessun nostro cliente: la richiesta viene respinta.</p>',
  'pwnet@localhost', '127.0.0.1', 25 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_modmail_conf WHERE CODICE = 'PW_NO_CORRISP_PORTALE' AND LINGUA = 'IT');
INSERT INTO pw_modmail_conf (CODICE, DESCRIZIONE, LINGUA, ATT_TEMP, OGGETTOMAIL, CORPOMAIL, MAILSENDER, SMTP, SMTPPORT)
  SELECT 'PW_NO_CORRISP_PORTALE', 'Portal request without customer', 'EN', 0, '%provenienza%: access request not granted',
  '<p>The VAT number %DISP% of your access request to %provenienza% matches none of our customers: the request was not granted.</p>',
  'pwnet@localhost', '127.0.0.1', 25 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_modmail_conf WHERE CODICE = 'PW_NO_CORRISP_PORTALE' AND LINGUA = 'EN');
-- the 'system' user whose login (FunzioniPegasoWeb.CaricaLoginSystem) the services' automatic jobs run under: no password, and no
-- sign-in reaches it (the logins skip CODICE 'system'); the licence check does not exempt it (only the support user 'assistenza' is exempted)
INSERT IGNORE INTO an_utenti (CODICE, UTENTE, NOME, COGNOME, PASSWORD, DATAPASSWORD, LINGUA, GIORNIVALIDITAPASSWORD, CULTUREINFO, GRUPPOAZIENDE)
  VALUES ('system', 'system', 'Utente', 'di sistema', '', 0, 'IT', 0, 'it-IT', 'GRP01');
-- the ticket model (dt_ticket_save, key 1) that a confirmed portal or dashboard access request opens for the company (GestionePegasoWeb
-- MODELLOTICKETAUTH / MODTICKETAUTHDASH), its topic, its type and its numbering (AC/ + 5 digits)
INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) SELECT 'ACCPORT', 'Accessi ai portali', '01' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM an_ticket_argo WHERE CODICE = 'ACCPORT');
INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) SELECT 'RICHACC', 'Richiesta di accesso', '01' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM an_ticket_tipologia WHERE CODICE = 'RICHACC');
INSERT IGNORE INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES
  ('01', 'TICKET', 'A_ACCPORT', 1, 'Prefisso', 'V', 3, 'AC/', ''), ('01', 'TICKET', 'A_ACCPORT', 2, 'Numero', 'N', 5, 'CNTACCPORT', '');
INSERT IGNORE INTO dt_ticket_save (CHIAVE, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DESCRIZIONEMODELLO, UTENTEIMMISSIONE, DITTA)
  VALUES (1, '', 'NUO', 'ACCPORT', 'RICHACC', 'Richiesta di accesso al portale', 'Richiesta di accesso: verificare il richiedente e approvare o respingere.', 'Richiesta di accesso', 'system', '01');
INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, GRUPPOFUNZIONI, FUNZIONE, VALORE)
  SELECT '01', '', '', 'GestionePegasoWeb', '', F, '1' FROM (SELECT 'MODELLOTICKETAUTH' F UNION ALL SELECT 'MODTICKETAUTHDASH') P
  WHERE NOT EXISTS (SELECT 1 FROM pw_accessi_fun A WHERE A.PROGRAMMA = 'GestionePegasoWeb' AND A.FUNZIONE = P.F);
-- the acknowledgement of a confirmed portal or dashboard access request (PW_PRESA_CARICO_PORTALE, in Italian and in English):
-- %provenienza% is the app, %DISP% the device (a portal's VAT number), %DISPMOD% / %DISPBRAND% its model and brand
INSERT INTO pw_modmail_conf (CODICE, DESCRIZIONE, LINGUA, ATT_TEMP, OGGETTOMAIL, CORPOMAIL, MAILSENDER, SMTP, SMTPPORT)
  SELECT 'PW_PRESA_CARICO_PORTALE', 'Richiesta di accesso presa in carico', 'IT', 0, '%provenienza%: richiesta di accesso presa in carico',
  '<p>La tua richiesta di accesso a %provenienza% per %DISP% (%DISPBRAND% %DISPMOD%) è stata presa in carico: riceverai una e-mail quando sarà approvata.</p>',
  'pwnet@localhost', '127.0.0.1', 25 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_modmail_conf WHERE CODICE = 'PW_PRESA_CARICO_PORTALE' AND LINGUA = 'IT');
INSERT INTO pw_modmail_conf (CODICE, DESCRIZIONE, LINGUA, ATT_TEMP, OGGETTOMAIL, CORPOMAIL, MAILSENDER, SMTP, SMTPPORT)
  SELECT 'PW_PRESA_CARICO_PORTALE', 'Access request taken in charge', 'EN', 0, '%provenienza%: access request taken in charge',
  '<p>Your access request to %provenienza% for %DISP% (%DISPBRAND% %DISPMOD%) has been taken in charge: you will receive an e-mail once it is approved.</p>',
  'pwnet@localhost', '127.0.0.1', 25 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_modmail_conf WHERE CODICE = 'PW_PRESA_CARICO_PORTALE' AND LINGUA = 'EN');
-- the company's VAT code (an_aziende.IVA: the rows of a customer with none of its own take it), a seeded 22% code
INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, NATURA, DITTA) SELECT '22', 'Iva 22%', 22, '', '', '01' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM an_assogiva WHERE CODICE = '22');
UPDATE an_aziende SET IVA = '22' WHERE CODICE = '01' AND COALESCE(IVA, '') = '';
-- the product's barcode slots BindBarcodeToProduct fills (an_prod_pa additional parameters), the counter of a picking list
-- with no configuration, the company and group the access requests and the dashboard approval give new users, the 001 invoice rows export layout
INSERT INTO pw_pa_conf (NOMETABELLA, CAMPO, TIPO, LUNGHEZZA, LISTAVALORI, CONDIZIONI, ORDINE, OPZIONI, DITTA)
  SELECT 'an_prod_pa', 'BARCODENUOVO1', 's', '50', '', '', 1, '', '01' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_pa_conf WHERE NOMETABELLA = 'an_prod_pa' AND CAMPO = 'BARCODENUOVO1');
INSERT INTO pw_pa_conf (NOMETABELLA, CAMPO, TIPO, LUNGHEZZA, LISTAVALORI, CONDIZIONI, ORDINE, OPZIONI, DITTA)
  SELECT 'an_prod_pa', 'BARCODENUOVOMASTERBOX1', 's', '50', '', '', 2, '', '01' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_pa_conf WHERE NOMETABELLA = 'an_prod_pa' AND CAMPO = 'BARCODENUOVOMASTERBOX1');
INSERT IGNORE INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'LISTEMAGAZZINO', '', 1, 'Liste di magazzino', 'SN', 0, 'CNTLISTEMAG', '');
INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, GRUPPOFUNZIONI, FUNZIONE, VALORE)
  SELECT '01', '', '', 'GestionePegasoWeb', '', F, V FROM (SELECT 'AZIENDAACCESSOUTENTE' F, '01' V UNION ALL SELECT 'GRUPPOACCESSOUTENTE', 'AMMINISTRAZIONE') p
  WHERE NOT EXISTS (SELECT 1 FROM pw_accessi_fun a WHERE a.PROGRAMMA = 'GestionePegasoWeb' AND a.FUNZIONE = p.F);
INSERT IGNORE INTO pw_report_xls (CHIAVELINGUA, NOMEREPORT, CAMPO, DESCRIZIONE, TIPO, ORDINE) VALUES (1420, 'righefattven', '', 'Righe fatture', '', 0),
  (1421, 'righefattven', 'NUMEROFATTURA', 'Numero fattura', 'testo', 1), (1422, 'righefattven', 'DATAFATTURA', 'Data fattura', 'ddmmyyyy', 2), (1423, 'righefattven', 'CAUSALE', 'Causale', 'testo', 3),
  (1424, 'righefattven', 'CLIENTEFATTURAZIONE', 'Cliente', 'testo', 4), (1425, 'righefattven', 'CODICEARTICOLO', 'Articolo', 'testo', 5), (1426, 'righefattven', 'DESCRIZIONEARTICOLO', 'Descrizione', 'testo', 6),
  (1427, 'righefattven', 'UM', 'UM', 'testo', 7), (1428, 'righefattven', 'QUANTITA', 'Quantità', 'valore,2', 8), (1429, 'righefattven', 'PREZZO', 'Prezzo', 'valore,2', 9),
  (1430, 'righefattven', 'VATOT', 'Totale', 'valore,2', 10), (1431, 'righefattven', 'ORIPREFEU', 'Origine preferenziale', 'special', 11), (1432, 'righefattven', 'NOTE', 'Note', 'note', 12);
INSERT IGNORE INTO pw_report_xls_desc (CODICE, LINGUA, VALORE) VALUES (1420, 'IT', 'RigheFatture'), (1420, 'EN', 'InvoiceRows'), (1421, 'EN', 'Invoice number'), (1422, 'EN', 'Invoice date'),
  (1423, 'EN', 'Reason'), (1424, 'EN', 'Customer'), (1425, 'EN', 'Product'), (1426, 'EN', 'Description'), (1427, 'EN', 'UM'), (1428, 'EN', 'Quantity'), (1429, 'EN', 'Price'), (1430, 'EN', 'Total'),
  (1431, 'EN', 'Preferential origin'), (1432, 'EN', 'Notes');
-- the layout of the pro-forma list's Excel export (testatefattprof), as the invoice rows export's
INSERT IGNORE INTO pw_report_xls (CHIAVELINGUA, NOMEREPORT, CAMPO, DESCRIZIONE, TIPO, ORDINE) VALUES (1440, 'testatefattprof', '', 'Fatture proforma', '', 0),
  (1441, 'testatefattprof', 'NUMEROFATTURA', 'Numero fattura', 'testo', 1), (1442, 'testatefattprof', 'DATAFATTURA', 'Data fattura', 'ddmmyyyy', 2), (1443, 'testatefattprof', 'CAUSALE', 'Causale', 'testo', 3),
  (1444, 'testatefattprof', 'INTESTATARIO', 'Cliente', 'testo', 4), (1445, 'testatefattprof', 'VALUTA', 'Valuta', 'testo', 5), (1446, 'testatefattprof', 'TOTALE', 'Totale', 'valore,2', 6),
  (1447, 'testatefattprof', 'NOTE', 'Note', 'note', 7);
INSERT IGNORE INTO pw_report_xls_desc (CODICE, LINGUA, VALORE) VALUES (1440, 'IT', 'FattureProforma'), (1440, 'EN', 'ProformaInvoices'), (1441, 'EN', 'Invoice number'), (1442, 'EN', 'Invoice date'),
  (1443, 'EN', 'Reason'), (1444, 'EN', 'Customer'), (1445, 'EN', 'Currency'), (1446, 'EN', 'Total'), (1447, 'EN', 'Notes');
-- the password-reset mail (PW_RESET_PSW_MAIL, in Italian and in the English it falls back to) that Access.svc/forgottenPassword sends:
-- %provenienza% is the app, %linkResetPassword% the reset page (web.config URL_RESET_PASSWORD) with the request's token (t=);
-- sent from the site's sender through its SMTP server (web.config)
INSERT INTO pw_modmail_conf (CODICE, DESCRIZIONE, LINGUA, ATT_TEMP, OGGETTOMAIL, CORPOMAIL, MAILSENDER, SMTP, SMTPPORT)
  SELECT 'PW_RESET_PSW_MAIL', 'Reimpostazione password', 'IT', 0, '%provenienza%: reimposta la tua password',
  '<p>Hai chiesto di reimpostare la password di %provenienza%. Scegli la nuova password aprendo questo collegamento entro due ore:</p><p><a href="%linkResetPassword%">%linkResetPassword%</a></p><p>Se non l''hai chiesto tu, ignora questa e-mail.</p>',
  'pwnet@localhost', '127.0.0.1', 25 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_modmail_conf WHERE CODICE = 'PW_RESET_PSW_MAIL' AND LINGUA = 'IT');
INSERT INTO pw_modmail_conf (CODICE, DESCRIZIONE, LINGUA, ATT_TEMP, OGGETTOMAIL, CORPOMAIL, MAILSENDER, SMTP, SMTPPORT)
  SELECT 'PW_RESET_PSW_MAIL', 'Password reset', 'EN', 0, '%provenienza%: reset your password',
  '<p>You asked to reset your %provenienza% password. Choose the new password by opening this link within two hours:</p><p><a href="%linkResetPassword%">%linkResetPassword%</a></p><p>If you did not ask for it, ignore this e-mail.</p>',
  'pwnet@localhost', '127.0.0.1', 25 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_modmail_conf WHERE CODICE = 'PW_RESET_PSW_MAIL' AND LINGUA = 'EN');
-- the company's generic customer code structure (pw_confcodici GRUPPO 'ELEMENTO', CODICE ''), which a profiled web-shop customer's
-- new code follows (eCommerce.svc): after the service's 'C', a five-digit running number one above the highest such code on file (NM);
-- eCommerceService.svc numbers a new invoiced customer from the structure's ORDINE 0 row in the same way, after its 'R'
INSERT IGNORE INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'ELEMENTO', '', 1, 'Numero', 'NM', 5, '', ''),
  ('01', 'ELEMENTO', '', 0, 'Numero', 'NM', 5, '', '');
-- the company's default storage phase, which a production order's cycle ends with (an_prz_fasi STOCCAGGIODEF, FunzioniAnagrafiche);
-- a storage phase (STOCCAGGIO), whose deposits the order card's labels tab and the lists of storage phases read
INSERT IGNORE INTO an_prz_fasi (CODICE, DESCRIZIONE, STOCCAGGIO, STOCCAGGIODEF, DITTA) VALUES ('STOCCAGGIO', 'Stoccaggio', 1, 1, '01');
-- the product's carton weight and sizes (an_prod_pa CARTON_*), shown on the handhelds' showroom card
INSERT INTO pw_pa_conf (NOMETABELLA, CAMPO, TIPO, LUNGHEZZA, LISTAVALORI, CONDIZIONI, ORDINE, OPZIONI, DITTA)
  SELECT 'an_prod_pa', C.CAMPO, 'd', '18', '', '', C.ORDINE, '', '01' FROM (SELECT 'CARTON_NETTO' AS CAMPO, 3 AS ORDINE UNION ALL SELECT 'CARTON_L', 4 UNION ALL SELECT 'CARTON_W', 5 UNION ALL SELECT 'CARTON_H', 6) C
  WHERE NOT EXISTS (SELECT 1 FROM pw_pa_conf P WHERE P.NOMETABELLA = 'an_prod_pa' AND P.CAMPO = C.CAMPO);
-- the company's default storage phase, which a production order's cycle ends with (an_prz_fasi STOCCAGGIODEF, FunzioniAnagrafiche)
INSERT IGNORE INTO an_prz_fasi (CODICE, DESCRIZIONE, STOCCAGGIODEF, DITTA) VALUES ('STOCCAGGIO', 'Stoccaggio', 1, '01');
-- the e-invoice transmission document types (SDI TipoDocumento) by flow: 1 e-invoice, 2 simplified e-invoice, 4 the e-invoiced integrations
-- that replaced the foreign-transactions return; the sales causali offered for e-invoicing and the e-invoice windows read them by flow
INSERT IGNORE INTO an_tipodoc_trasm (CODICE, DESCRIZIONE, FLUSSO) VALUES ('TD01', 'Fattura', 1), ('TD02', 'Acconto/anticipo su fattura', 1),
  ('TD03', 'Acconto/anticipo su parcella', 1), ('TD04', 'Nota di credito', 1), ('TD05', 'Nota di debito', 1), ('TD06', 'Parcella', 1),
  ('TD07', 'Fattura semplificata', 2), ('TD08', 'Nota di credito semplificata', 2), ('TD09', 'Nota di debito semplificata', 2),
  ('TD16', 'Integrazione fattura reverse charge interno', 4), ('TD17', 'Integrazione/autofattura per acquisto servizi dall''estero', 4),
  ('TD18', 'Integrazione per acquisto di beni intracomunitari', 4), ('TD19', 'Integrazione/autofattura per acquisto di beni ex art. 17 c.2 DPR 633/72', 4),
  ('TD20', 'Autofattura per regolarizzazione e integrazione delle fatture', 1), ('TD21', 'Autofattura per splafonamento', 1),
  ('TD22', 'Estrazione beni da Deposito IVA', 1), ('TD23', 'Estrazione beni da Deposito IVA con versamento dell''IVA', 1),
  ('TD24', 'Fattura differita di cui all''art. 21, comma 4, lett. a)', 1), ('TD25', 'Fattura differita di cui all''art. 21, comma 4, terzo periodo lett. b)', 1),
  ('TD26', 'Cessione di beni ammortizzabili e per passaggi interni', 1), ('TD27', 'Fattura per autoconsumo o per cessioni gratuite senza rivalsa', 1),
  ('TD28', 'Acquisti da San Marino con IVA (fattura cartacea)', 4);
-- production orders' transit warehouse (MAGAZZINOTRANSITOPRODUZIONE), through which the bill of materials' pick and the phase deposits
-- move the components, and the default causali (an_causalimaga_default) of what they move: the pick's out of transit (29) and into the
-- component's warehouse (32), the bill of materials' transfer out of production (31) and its load into transit (30, which a component's
-- pick window and the deposits' pick check look up), the phase deposits' restore from production (65)
-- and their deposit from production (18, into the phase's warehouse, taking the pieces out of process); each moves a traced lot's available
-- stock (AGGLOTTODISPONIBILE) the way it moves the warehouse's
INSERT INTO an_magazzini (CODICE, DESCRIZIONE, TIPOMAGAZZINO, DITTA) SELECT 'TRANSITO', 'Transito produzione', 'INT', '01' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM an_magazzini WHERE CODICE = 'TRANSITO');
INSERT IGNORE INTO an_aziende_param (DITTA, CODICE, VALORE) VALUES ('01', 'MAGAZZINOTRANSITOPRODUZIONE', 'TRANSITO');
INSERT IGNORE INTO an_causalimaga (CODICE, DESCRIZIONE, SEGNO, AGGQUANTITA, AGGMOVIMENTIDISPONIBILI, AGGLOTTODISPONIBILE, DITTA) VALUES ('PRELPROD', 'Prelievo per produzione', '-', '-', '-', '-', '01'),
  ('CARPROD', 'Carico per produzione', '+', '+', '+', '+', '01'), ('TRASFPROD', 'Scarico per trasferimento produzione', '-', '-', '-', '-', '01'), ('CARTRASFPROD', 'Carico per trasferimento produzione', '+', '+', '+', '+', '01'),
  ('RECPROD', 'Recupero da versamento produzione', '+', '+', '+', '+', '01');
INSERT IGNORE INTO an_causalimaga (CODICE, DESCRIZIONE, SEGNO, AGGQUANTITA, AGGMOVIMENTIDISPONIBILI, AGGQUANTITAINLAVORAZIONE, AGGLOTTODISPONIBILE, DITTA) VALUES ('VERSPROD', 'Versamento da produzione', '+', '+', '+', '-', '+', '01');
INSERT IGNORE INTO an_causalimaga_default (CODICE, CAUSALE, DITTA) VALUES (29, 'PRELPROD', '01'), (32, 'CARPROD', '01'), (31, 'TRASFPROD', '01'), (30, 'CARTRASFPROD', '01'), (65, 'RECPROD', '01'), (18, 'VERSPROD', '01');
-- the movement list of a production order's pick (GestioneMagazzino CONFLISTPRELORDPROD): from the main warehouse into the transit
-- warehouse, numbered by the lists' counter (LISTEMAGAZZINO), described by the order's number
INSERT IGNORE INTO dt_maga_list_preset (CODICE, DESCRIZIONE, MAGAZZINOORIGINE, MAGAZZINODESTINAZIONE, TIPOLISTA, DESCRIZIONELISTA, DITTA)
  VALUES ('PRELORDPROD', 'Prelievo per ordine di produzione', 'SEDE', 'TRANSITO', 6, 'Prelievo ordine di produzione %NUMERO%', '01');
INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, GRUPPOFUNZIONI, FUNZIONE, VALORE) SELECT '01', '', '', 'GestioneMagazzino', '', 'CONFLISTPRELORDPROD', 'PRELORDPROD'
  FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_accessi_fun WHERE PROGRAMMA = 'GestioneMagazzino' AND FUNZIONE = 'CONFLISTPRELORDPROD');
-- the default causale of a pick from a job (an_causalimaga_default 15), which deleting a production deposit looks up (the deposits of a
-- reworked serial, a deposit removed on the order's card) to give the job's picked quantities back
INSERT IGNORE INTO an_causalimaga (CODICE, DESCRIZIONE, SEGNO, AGGQUANTITA, AGGMOVIMENTIDISPONIBILI, AGGLOTTODISPONIBILE, DITTA) VALUES ('PRELCOMM', 'Prelievo da commessa', '-', '-', '-', '-', '01');
INSERT IGNORE INTO an_causalimaga_default (CODICE, CAUSALE, DITTA) VALUES (15, 'PRELCOMM', '01');
-- the internal numbers of new lots (a dummy lot of an inventory row, a lot made on receipt or in production): every lot type is
-- numbered by one 6-digit counter (LOTTI), the length of a lot number the handhelds send (WCF_LUNGHEZZANUMEROLOTTO, 6 by default)
INSERT IGNORE INTO an_lotti_tipo (CODICE, DESCRIZIONE, CONTATORE, DITTA) VALUES (0, 'Produzione', 'LOTTI', '01'), (1, 'Acquisto', 'LOTTI', '01'),
  (2, 'Conto lavoro', 'LOTTI', '01'), (3, 'Nessun ordine', 'LOTTI', '01'), (4, 'Fittizio', 'LOTTI', '01'), (5, 'Ricevuto da cliente', 'LOTTI', '01');
INSERT IGNORE INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'LOTTI', 'LOTTI', 1, 'Numero lotto', 'N', 6, 'CNTLOTTI', '');
-- the layout of the pro-forma rows search's Excel export (righefattprof), as the invoice rows export's
INSERT IGNORE INTO pw_report_xls (CHIAVELINGUA, NOMEREPORT, CAMPO, DESCRIZIONE, TIPO, ORDINE) VALUES (1460, 'righefattprof', '', 'Righe fatture proforma', '', 0),
  (1461, 'righefattprof', 'NUMEROFATTURA', 'Numero fattura', 'testo', 1), (1462, 'righefattprof', 'DATAFATTURA', 'Data fattura', 'ddmmyyyy', 2), (1463, 'righefattprof', 'CAUSALE', 'Causale', 'testo', 3),
  (1464, 'righefattprof', 'CLIENTEFATTURAZIONE', 'Cliente', 'testo', 4), (1465, 'righefattprof', 'CODICEARTICOLO', 'Articolo', 'testo', 5), (1466, 'righefattprof', 'DESCRIZIONEARTICOLO', 'Descrizione', 'testo', 6),
  (1467, 'righefattprof', 'UM', 'UM', 'testo', 7), (1468, 'righefattprof', 'QUANTITA', 'Quantità', 'valore,2', 8), (1469, 'righefattprof', 'PREZZO', 'Prezzo', 'valore,2', 9),
  (1470, 'righefattprof', 'VATOT', 'Totale', 'valore,2', 10), (1471, 'righefattprof', 'NOTE', 'Note', 'note', 11);
INSERT IGNORE INTO pw_report_xls_desc (CODICE, LINGUA, VALORE) VALUES (1460, 'IT', 'RigheProforma'), (1460, 'EN', 'ProformaRows'), (1461, 'EN', 'Invoice number'), (1462, 'EN', 'Invoice date'),
  (1463, 'EN', 'Reason'), (1464, 'EN', 'Customer'), (1465, 'EN', 'Product'), (1466, 'EN', 'Description'), (1467, 'EN', 'UM'), (1468, 'EN', 'Quantity'), (1469, 'EN', 'Price'), (1470, 'EN', 'Total'),
  (1471, 'EN', 'Notes');
-- the default causali (an_causalimaga_default) of the movements the handhelds' warehouse services and the screens book, each moving the
-- stock, a traced lot's available stock and the location stock (SEGNO) the way the goods go: a stock correction (Warehouse CorrectionSite
-- and SendMovement's corrections: load 5, unload 6; of an asset 81, 82), a move between locations (MoveSite and SendMovement's moves: out 70,
-- in 69), a job's manual withdrawal and return (JobManualCorrection: 21, 22), an asset taken out of its warehouse and loaded into the one
-- named (AssetManualCorrection: out 83, in 84), the components taken onto a job (16: a production order's picking list confirmed by the
-- handhelds, a job's component deleted from the order's bill of materials, the hours booked on a job's requests), the sales DDT rows of an
-- invoice made from a preparation (sale with order 23, without 24, free goods 62 and with order 63, return 64, the load into the customer's
-- consignment warehouse 73) and the packaging unloaded on shipment (38)
INSERT IGNORE INTO an_causalimaga (CODICE, DESCRIZIONE, SEGNO, AGGQUANTITA, AGGMOVIMENTIDISPONIBILI, AGGLOTTODISPONIBILE, DITTA) VALUES
  ('RETTCAR', 'Rettifica di carico', '+', '+', '+', '+', '01'), ('RETTSCAR', 'Rettifica di scarico', '-', '-', '-', '-', '01'),
  ('RETTCARCESP', 'Rettifica di carico cespite', '+', '+', '+', '+', '01'), ('RETTSCARCESP', 'Rettifica di scarico cespite', '-', '-', '-', '-', '01'),
  ('TRASFSCAR', 'Trasferimento in uscita', '-', '-', '-', '-', '01'), ('TRASFCAR', 'Trasferimento in entrata', '+', '+', '+', '+', '01'),
  ('PRELCOMMMAN', 'Prelievo manuale in commessa', '-', '-', '-', '-', '01'), ('RESOCOMMMAN', 'Reso manuale da commessa', '+', '+', '+', '+', '01'),
  ('TRASFSCARCESP', 'Trasferimento cespite in uscita', '-', '-', '-', '-', '01'), ('TRASFCARCESP', 'Trasferimento cespite in entrata', '+', '+', '+', '+', '01'),
  ('CARCOMM', 'Carico componenti su commessa', '-', '-', '-', '-', '01'),
  ('VENDORD', 'Vendita con ordine', '-', '-', '-', '-', '01'), ('VENDDDT', 'Vendita con DDT diretto', '-', '-', '-', '-', '01'),
  ('OMAGGIO', 'Omaggio', '-', '-', '-', '-', '01'), ('OMAGGIOORD', 'Omaggio con ordine', '-', '-', '-', '-', '01'), ('RESOCLI', 'Reso da cliente', '+', '+', '+', '+', '01'),
  ('CARCONTOVEND', 'Carico merce in conto vendita', '+', '+', '+', '+', '01'), ('SCARIMBVEND', 'Scarico imballi di vendita', '-', '-', '-', '-', '01');
INSERT IGNORE INTO an_causalimaga_default (CODICE, CAUSALE, DITTA) VALUES (5, 'RETTCAR', '01'), (6, 'RETTSCAR', '01'), (81, 'RETTCARCESP', '01'), (82, 'RETTSCARCESP', '01'),
  (70, 'TRASFSCAR', '01'), (69, 'TRASFCAR', '01'), (21, 'PRELCOMMMAN', '01'), (22, 'RESOCOMMMAN', '01'), (83, 'TRASFSCARCESP', '01'), (84, 'TRASFCARCESP', '01'),
  (16, 'CARCOMM', '01'), (23, 'VENDORD', '01'), (24, 'VENDDDT', '01'), (62, 'OMAGGIO', '01'), (63, 'OMAGGIOORD', '01'), (64, 'RESOCLI', '01'), (73, 'CARCONTOVEND', '01'),
  (38, 'SCARIMBVEND', '01');
-- 003 mobile activity reports (CreateActivityReport): numbered by one counter, the RAPP code structure with no code of its own that
-- the kernel falls back to; an automatic counter (CONTATORESEPARATO 1) stores the number it hands out, so the next report takes the next
INSERT IGNORE INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE, CONTATORESEPARATO)
  VALUES ('01', 'RAPP', '', 1, 'Numero rapportino', 'N', 6, 'CNTRAPP', '', 1);
-- the generic ticket numbering (pw_confcodici TICKET with no code) that the kernel falls back to for a ticket whose topic and type
-- have none of their own, e.g. a support ticket opened on the customer portal (Portali.svc support/ticket): one 6-digit counter;
-- the public document type (PUBBLICAZIONE 2, the customer portal's) the portal files a ticket's attachments under (GestioneTicket TIPODOCALLEGATOPUBBLICO)
INSERT IGNORE INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'TICKET', '', 1, 'Numero ticket', 'N', 6, 'CNTTICKET', '');
INSERT IGNORE INTO an_tipidoc (CODICE, DESCRIZIONE, PUBBLICAZIONE, DITTA) VALUES ('PORTALE', 'Allegati del portale', 2, '01');
INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, GRUPPOFUNZIONI, FUNZIONE, VALORE) SELECT '01', '', '', 'GestioneTicket', '', 'TIPODOCALLEGATOPUBBLICO', 'PORTALE'
  FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_accessi_fun WHERE PROGRAMMA = 'GestioneTicket' AND FUNZIONE = 'TIPODOCALLEGATOPUBBLICO');
-- 001 the invoice card's e-invoice XML ("anteprima XML", "XML semplificato"): one configuration for every nation class, causale and customer
-- (pw_conf_fattele LOCEST 0, CAUSALE and ELEMENTO empty), with no optional block, six decimals
INSERT INTO pw_conf_fattele (LOCEST, CAUSALE, ELEMENTO, DITTA) SELECT 0, '', '', '01' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_conf_fattele WHERE LOCEST = 0 AND CAUSALE = '' AND ELEMENTO = '');
-- 001 the e-invoice XML's seller (CedentePrestatore): the company's VAT number and tax code, ordinary tax regime (RF01) and seat
UPDATE an_aziende SET PARTITAIVA = '12345678903', CODICEFISCALE = '12345678903', REGIMEFISCALE = 'RF01', INDIRIZZO = 'Via Roma 1', CAP = '20100', CITTA = 'Milano', PROVINCIA = 'MI'
  WHERE CODICE = '01' AND COALESCE(PARTITAIVA, '') = '';
-- 001 archiving an invoice or a pro-forma (the cards' "archivia PDF", the pro-forma's "revisione fattura") and creating an invoice:
-- the document types of every sales causale with none of its own (pw_caustpdoc CICLO 0, CODCAUSALE and TIPOCAUSALE empty) and their an_tipidoc rows
INSERT IGNORE INTO an_tipidoc (CODICE, DESCRIZIONE, DITTA) VALUES ('FATVEN', 'Fatture di vendita', '01'), ('FATPRO', 'Fatture proforma', '01');
INSERT INTO pw_caustpdoc (CICLO, CODCAUSALE, TIPOCAUSALE, FATVEN, FATPRO, DITTA) SELECT 0, '', '', 'FATVEN', 'FATPRO', '01' FROM DUAL
  WHERE NOT EXISTS (SELECT 1 FROM pw_caustpdoc WHERE COALESCE(CODCAUSALE, '') = '' AND COALESCE(TIPOCAUSALE, '') = '' AND COALESCE(FATVEN, '') <> '');
-- 003 complaints from the app and the portal (PegasoMobile.svc complaints, their attachments): the document types they file a complaint's
-- files (GestioneReclami TIPODOCPORTALE: the portal's attachments) and its label photos (TIPODOCETICHPORTALE) under, both published
-- (PUBBLICAZIONE 2) so the customer reads them back
INSERT IGNORE INTO an_tipidoc (CODICE, DESCRIZIONE, PUBBLICAZIONE, DITTA) VALUES ('ETICHPORTALE', 'Etichette del portale', 2, '01');
INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, GRUPPOFUNZIONI, FUNZIONE, VALORE)
  SELECT '01', '', '', 'GestioneReclami', '', F, V FROM (SELECT 'TIPODOCPORTALE' F, 'PORTALE' V UNION ALL SELECT 'TIPODOCETICHPORTALE', 'ETICHPORTALE') P
  WHERE NOT EXISTS (SELECT 1 FROM pw_accessi_fun A WHERE A.PROGRAMMA = 'GestioneReclami' AND A.FUNZIONE = P.F);
-- 001 new sales documents (the new-invoice, staging, pro-forma and credit-note windows offer the causali of an_causaliven): an invoice
-- causale (FT, kind V), a pro-forma one (PF, kind V) and a credit-note one (NC, kind N), booked on their accounting causale (sales invoices
-- FT, credit notes NC; VAT register VE) and numbered through pw_causcont by a prefix and a yearly counter: invoices FT-, credit notes NC-,
-- pro-formas PF-, pre-invoices PR- (a '-', as the print layouts name their PDF files by the number; every causale has each kind's
-- numbering, as the invoice number check reads it for all of them)
-- 001 down-payment invoices: the down-payment window (creafatturaaccontodaordinevendita) offers and defaults to the sales causali of kind A,
-- and the invoice card's advances window deducts the invoices made on them; a down-payment causale (AC, kind A, e-invoice TD02) booked
-- as a sales invoice (accounting causale FT) and numbered with the invoices (FT-)
INSERT IGNORE INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, CAUSALEFISCALE, TIPODOCTRASM, DITTA) VALUES ('FT', 'Fattura di vendita', 'V', 'FT', 'TD01', '01'),
  ('PF', 'Fattura proforma', 'V', 'FT', 'TD01', '01'), ('NC', 'Nota di credito', 'N', 'NC', 'TD04', '01'), ('AC', 'Fattura di acconto', 'A', 'FT', 'TD02', '01');
INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) SELECT 'VE', 'Registro IVA vendite', '01' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM an_registriiva WHERE CODICE = 'VE');
INSERT INTO an_causalicont (CODICE, CODREGIVA, DESCRIZIONE, TIPO, DITTA) SELECT C.CODICE, 'VE', C.DESCRIZIONE, 1, '01'
  FROM (SELECT 'FT' AS CODICE, 'Fatture di vendita' AS DESCRIZIONE UNION ALL SELECT 'NC', 'Note di credito') C WHERE NOT EXISTS (SELECT 1 FROM an_causalicont A WHERE A.CODICE = C.CODICE);
INSERT INTO pw_causcont (CICLO, CODCAUSALE, TIPOCAUSALE, FATVEN, FATPRO, PREFAT, DITTA) SELECT 0, C.CODICE, '', C.FATVEN, 'PROF', 'PREF', '01'
  FROM (SELECT 'FT' AS CODICE, 'FATT' AS FATVEN UNION ALL SELECT 'PF', 'FATT' UNION ALL SELECT 'NC', 'NOTA' UNION ALL SELECT 'AC', 'FATT') C WHERE NOT EXISTS (SELECT 1 FROM pw_causcont P WHERE P.CODCAUSALE = C.CODICE);
INSERT IGNORE INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE)
  VALUES ('01', 'DOC', 'FATT', 1, 'Fatture di vendita', 'V', 3, 'FT-', ''), ('01', 'DOC', 'FATT', 2, 'Fatture di vendita', 'NY', 5, 'CNTFATT', ''),
  ('01', 'DOC', 'NOTA', 1, 'Note di credito', 'V', 3, 'NC-', ''), ('01', 'DOC', 'NOTA', 2, 'Note di credito', 'NY', 5, 'CNTNOTA', ''),
  ('01', 'DOC', 'PROF', 1, 'Fatture proforma', 'V', 3, 'PF-', ''), ('01', 'DOC', 'PROF', 2, 'Fatture proforma', 'NY', 5, 'CNTPROF', ''),
  ('01', 'DOC', 'PREF', 1, 'Prefatture', 'V', 3, 'PR-', ''), ('01', 'DOC', 'PREF', 2, 'Prefatture', 'NY', 5, 'CNTPREF', '');
-- 003 the app's leave requests (PegasoMobile.svc HR/permits/configuration): the justification types the app offers for a request
-- (HR_GestDipendenti TIPIGIUSTABIL), the absences (an_hr_giustif TIPOGIUST 2) that the request's approval chain handles; with none
-- the app lists no justification and no request can be made
INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, GRUPPOFUNZIONI, FUNZIONE, VALORE) SELECT '01', '', '', 'HR_GestDipendenti', '', 'TIPIGIUSTABIL', '2'
  FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM pw_accessi_fun WHERE PROGRAMMA = 'HR_GestDipendenti' AND FUNZIONE = 'TIPIGIUSTABIL');
-- 014 the production order label the code lays out itself (format ETICHETTAORDINE, printed as a PDF: SOFTWARE 0), which the label
-- configuration window's format picker offers and the order, deposit and handheld label prints (Warehouse.svc GenerateTag) look up
INSERT IGNORE INTO an_formatifoglio (CODICE, DESCRIZIONE, SOFTWARE, DITTA) VALUES ('ETICHETTAORDINE', 'Etichetta ordine di produzione', 0, '01');
-- 001 invoice card's e-invoicing tab and its details window: the kinds of notification the SDI sends back on an invoice, in words
INSERT INTO dt_fattele_state_desc (CODICE, LINGUA, VALORE) SELECT N.CODICE, N.LINGUA, N.VALORE FROM (
  SELECT 'RC' CODICE, 'IT' LINGUA, 'Ricevuta di consegna' VALORE UNION ALL SELECT 'NS', 'IT', 'Notifica di scarto' UNION ALL SELECT 'MC', 'IT', 'Notifica di mancata consegna'
  UNION ALL SELECT 'NE', 'IT', 'Notifica esito committente' UNION ALL SELECT 'DT', 'IT', 'Notifica decorrenza termini' UNION ALL SELECT 'AT', 'IT', 'Attestazione di trasmissione con impossibilità di recapito'
  UNION ALL SELECT 'RC', 'EN', 'Delivery receipt' UNION ALL SELECT 'NS', 'EN', 'Rejection notice' UNION ALL SELECT 'MC', 'EN', 'Failed delivery notice'
  UNION ALL SELECT 'NE', 'EN', 'Customer outcome notice' UNION ALL SELECT 'DT', 'EN', 'Expiry of terms notice' UNION ALL SELECT 'AT', 'EN', 'Transmission certificate, undeliverable') N
  WHERE NOT EXISTS (SELECT 1 FROM dt_fattele_state_desc D WHERE D.CODICE = N.CODICE AND D.LINGUA = N.LINGUA);
