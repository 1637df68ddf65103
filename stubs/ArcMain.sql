-- Schema of archive ArcMain of EcDitte (EcDitte\ArcMain.mdb), as the EcArch stand-in reads it:
-- field n of a record is the n-th column. Fields that the import leaves empty are named by place.
CREATE TABLE Main (
    IDDitta INTEGER PRIMARY KEY,
    ragioneSociale TEXT,
    campo2 INTEGER,
    via TEXT,
    numero TEXT,
    cap TEXT,
    comune TEXT,
    provincia TEXT,
    telefono TEXT,
    fax TEXT,
    email TEXT,
    campo11 TEXT,
    sitoWeb TEXT,
    partitaIVA TEXT,
    localitaIscrizione TEXT,
    numeroIscrizione TEXT,
    campo16 INTEGER,
    campo17 TEXT,
    campo18 TEXT,
    campo19 TEXT
);

CREATE TABLE Main1 (
    IDOperatore INTEGER PRIMARY KEY,
    IDDitta INTEGER,
    cognome TEXT,
    nome TEXT,
    titolo TEXT,
    albo TEXT,
    cittaAlbo TEXT,
    nIscrizione TEXT,
    via TEXT,
    numero TEXT,
    cap TEXT,
    comune TEXT,
    provincia TEXT,
    telefono TEXT,
    fax TEXT,
    email TEXT,
    campo16 TEXT,
    qualifica TEXT,
    campo18 INTEGER,
    nIscrizioneMinInt TEXT,
    campo20 TEXT
);
