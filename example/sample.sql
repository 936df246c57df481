-- Sample rows for the example host: user 1's entries and documents to add.
INSERT INTO Mitarbeiter (name, vorname, tgnummer) VALUES ('Muster', 'Hans', 'TG1001'), ('Beispiel', 'Anna', 'TG1002');
INSERT INTO Dokument VALUES ('D-100', 'Reglement'), ('D-200', 'Weisung');
INSERT INTO Berechtigung (dokumentid, mitarbeiternr, bemerkung, mandantnr, erstellt_am) VALUES ('D-100', 2, 'Einsicht', 1, localtimestamp);
