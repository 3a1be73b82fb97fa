-- One company. No licence row (pw_app_att stays empty: the licence check refuses).
INSERT IGNORE INTO an_aziende (CODICE, DESCRIZIONE, ALIAS, VALUTA, NAZIONE) VALUES ('01', 'Azienda di prova', 'AZ01', 'EUR', 'IT');
