-- CloudOfflineDb.mdb, the program's offline copy of the portal's data: the tables and columns that
-- ReadOfflineDB reads and that the portal's updates (webservice.php) write.
CREATE TABLE mms_slampdesk_anagrafiche (id INTEGER PRIMARY KEY, nome TEXT, cognome TEXT, data_nascita TEXT, citta TEXT, cap TEXT);
CREATE TABLE mms_slampdesk_card (id INTEGER PRIMARY KEY, idcard TEXT, punti INTEGER);
CREATE TABLE card2anagrafiche (id INTEGER PRIMARY KEY, idcard INTEGER, idanagrafica INTEGER);
CREATE TABLE mms_slampdesk_gift_card (id INTEGER PRIMARY KEY, idcard TEXT, data_emissione TEXT, idanagrafica INTEGER, valore REAL, note TEXT);
CREATE TABLE mms_slampdesk_gift_card_logs (id INTEGER PRIMARY KEY, idcard TEXT, data TEXT, operazione_desc TEXT, operazione_valore REAL, residuo REAL);
