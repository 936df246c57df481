-- The plug-in's database, in PostgreSQL's dialect as the SQL Server stand-in runs it.

-- T-SQL joins strings with +: NULL on either side gives NULL.
CREATE FUNCTION textplus(text, text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 || $2';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textplus);

CREATE TABLE Mitarbeiter (
    mitarbeiternr serial PRIMARY KEY,
    name text,
    vorname text,
    tgnummer text,
    klassifizierung int NOT NULL DEFAULT 1,
    aktiv int NOT NULL DEFAULT 1
);

CREATE TABLE Dokument (
    dokumentid text PRIMARY KEY,
    bezeichnung text NOT NULL
);

CREATE TABLE Berechtigung (
    eintragnr serial PRIMARY KEY,
    dokumentid text NOT NULL REFERENCES Dokument,
    mitarbeiternr int NOT NULL REFERENCES Mitarbeiter,
    bemerkung text,
    mandantnr int,
    erstellt_am timestamp,
    mutiert_am timestamp,
    mutierer int,
    aktiv boolean NOT NULL DEFAULT true
);

CREATE TABLE Mailqueue (
    mailnr serial PRIMARY KEY,
    empfaenger int NOT NULL REFERENCES Mitarbeiter,
    subject text,
    body text,
    erstellt_am timestamp NOT NULL DEFAULT localtimestamp
);

CREATE FUNCTION sp_plugin_berechtigung_getdata(mitarbeiternr int) RETURNS SETOF Berechtigung
LANGUAGE sql AS 'SELECT * FROM Berechtigung WHERE mandantnr = $1 ORDER BY eintragnr';

CREATE FUNCTION sp_plugin_berechtigung_checkdok(dokumentid text) RETURNS TABLE (status text, subject text, body text)
LANGUAGE sql AS $$
    SELECT CASE WHEN count(*) = 0 THEN 'NOK' ELSE 'OK' END,
           max('Berechtigung für Dokument ' || dokumentid),
           max('Sie haben eine Berechtigung für das Dokument ' || dokumentid || ' (' || bezeichnung || ') erhalten.')
    FROM Dokument WHERE dokumentid = $1
$$;

CREATE FUNCTION sp_plugin_berechtigung_insertrow(dokumentid text, mitarbeiternr int, bemerkung text, usernr int) RETURNS void
LANGUAGE sql AS 'INSERT INTO Berechtigung (dokumentid, mitarbeiternr, bemerkung, mandantnr, erstellt_am) VALUES ($1, $2, $3, $4, localtimestamp)';

CREATE FUNCTION sp_plugin_berechtigung_sendmail(empfaenger int, subject text, body text) RETURNS void
LANGUAGE sql AS 'INSERT INTO Mailqueue (empfaenger, subject, body) VALUES ($1, $2, $3)';

CREATE FUNCTION sp_plugin_berechtigung_deleteentry(mutierer int, eintrag int) RETURNS void
LANGUAGE sql AS 'UPDATE Berechtigung SET aktiv = false, mutierer = $1, mutiert_am = localtimestamp WHERE eintragnr = $2';
