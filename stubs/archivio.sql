-- The archive's tables, with the columns that the program's SQL names, for the SQLite stand-in of
-- the Access archive (stubs/OleDb.vb). Make an archive with: sqlite3 FILE < stubs/archivio.sql
CREATE TABLE INBOX (
    F_INB__MESSAGEID TEXT,
    F_INB_______FROM TEXT,
    F_INB_EMAIL_FROM TEXT,
    F_INB_________TO TEXT,
    F_INB____SUBJECT TEXT,
    F_INB_DATAARRIVO TEXT,
    F_INB__MESSAGGIO TEXT,
    F_INB_ORIGINALID TEXT,
    F_INB__NUMATTACH INTEGER,
    F_INB__FLAGLETTO INTEGER,
    F_INB_CANCELLATO INTEGER,
    F_INB___RICEVUTA INTEGER
);
CREATE TABLE ATTACH (
    F_ATT__MESSAGEID TEXT,
    F_ATT__ORIGINALE TEXT,
    F_ATT___ATTACHID TEXT
);
CREATE TABLE OUTBOX (
    F_OUT_ID INTEGER,
    F_OUT_IDMESS TEXT,
    F_OUT_FLGSTA TEXT,
    F_OUT_DATMES TEXT,
    F_OUT__ESITO TEXT
);
