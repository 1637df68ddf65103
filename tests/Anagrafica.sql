-- The old archive Anagrafica.mdb, with the tables and columns that the import reads, and a few rows:
-- companies 1 and 2 have staff (a staff row of 2 names a person who is missing, person 1 has two
-- staff rows of 1, not next to each other), person 4 has no company, company 3 has no staff.
CREATE TABLE tabDitte (IDDitta INTEGER PRIMARY KEY, nome TEXT, via TEXT, numero TEXT, cap TEXT, comune TEXT, provincia TEXT, telefono TEXT, fax TEXT, email TEXT, sitoWeb TEXT, partitaIVA TEXT, settore INTEGER, localitàAlboArtigiani TEXT, numeroAlboArtigiani TEXT, localitàCCIAA TEXT, numeroCCIAA TEXT);
CREATE TABLE tabAnagrafica (IDPersona INTEGER PRIMARY KEY, cognome TEXT, nome TEXT, titolo INTEGER, albo INTEGER, città TEXT, nIscrizione TEXT, via TEXT, numero TEXT, cap TEXT, comune TEXT, provincia TEXT, telefono TEXT, cellulare TEXT, fax TEXT, email TEXT, nIscrizioneMinInt TEXT);
CREATE TABLE tabPersonaleDitte (IDDitta INTEGER, IDPersona INTEGER, IDQualifica INTEGER);
CREATE TABLE tabQualifica (IDQualifica INTEGER PRIMARY KEY, qualifica TEXT);
CREATE TABLE tabSettore (IDSettore INTEGER PRIMARY KEY, settore TEXT);
CREATE TABLE tabTitolo (IDTitolo INTEGER PRIMARY KEY, titolo TEXT);
CREATE TABLE tabAlbo (IDAlbo INTEGER PRIMARY KEY, albo TEXT);

INSERT INTO tabQualifica VALUES (1, 'Titolare'), (2, 'Tecnico');
INSERT INTO tabSettore VALUES (1, 'Impianti');
INSERT INTO tabTitolo VALUES (1, 'Ing.'), (2, 'Geom.');
INSERT INTO tabAlbo VALUES (1, 'Ingegneri'), (2, 'Geometri');
INSERT INTO tabDitte VALUES
    (1, 'Rossi Impianti', 'Via Roma', '1', '24100', 'Bergamo', 'BG', '035 111', '035 112', 'info@rossi.it', 'www.rossi.it', '01234567890', 1, 'Bergamo', 'ART-1', 'Milano', 'MI-1'),
    (2, 'Bianchi Srl', 'Via Po', '2', '25100', 'Brescia', 'BS', '030 222', NULL, NULL, NULL, '09876543210', 1, '', NULL, 'Brescia', 'BS-2'),
    (3, 'Verdi Snc', 'Via Dante', '3', '20100', 'Milano', 'MI', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL);
INSERT INTO tabAnagrafica VALUES
    (1, 'Rossi', 'Mario', 1, 1, 'Bergamo', '1234', 'Via Verdi', '5', '24100', 'Bergamo', 'BG', '035 333', '333 1', NULL, 'mario@rossi.it', NULL),
    (2, 'Neri', 'Anna', 2, 2, 'Bergamo', '567', 'Via Mazzini', '6', '24100', 'Bergamo', 'BG', NULL, NULL, NULL, NULL, NULL),
    (3, 'Gialli', 'Luca', NULL, NULL, NULL, NULL, 'Via Po', '2', '25100', 'Brescia', 'BS', '030 444', NULL, NULL, NULL, NULL),
    (4, 'Blu', 'Carla', 1, 2, 'Milano', '89', 'Via Manzoni', '7', '20100', 'Milano', 'MI', NULL, '333 4', NULL, NULL, 'MI-4');
INSERT INTO tabPersonaleDitte VALUES (1, 1, 1), (1, 2, 2), (2, 9, 2), (2, 3, 1), (1, 1, 2);
