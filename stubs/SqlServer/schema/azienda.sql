-- Stand-in for SQL Server: an ERP company database, with only the tables and columns that the
-- delivery-note customisation and the price-list import use.
CREATE TABLE IF NOT EXISTS anagra (
    an_conto INTEGER NOT NULL PRIMARY KEY,
    an_tipo  TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS artico (
    codditt    TEXT COLLATE NOCASE NOT NULL,
    ar_codart  TEXT COLLATE NOCASE NOT NULL,
    ar_descr   TEXT,
    ar_desint  TEXT,
    ar_codtagl INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY (codditt, ar_codart)
);
CREATE TABLE IF NOT EXISTS artest (
    codditt      TEXT COLLATE NOCASE NOT NULL,
    ae_codartf   TEXT COLLATE NOCASE NOT NULL,
    ae_forn      INTEGER NOT NULL,
    ae_codmarc   INTEGER NOT NULL DEFAULT 0,
    ae_siglaforn TEXT,
    ae_descr     TEXT,
    ae_desint    TEXT,
    ae_unmis     TEXT,
    ae_codiva    INTEGER,
    ae_famprod   TEXT,
    ae_codart    TEXT,
    ae_ultagg    DATETIME,
    PRIMARY KEY (codditt, ae_codartf, ae_forn, ae_codmarc)
);
CREATE TABLE IF NOT EXISTS listses (
    codditt    TEXT COLLATE NOCASE NOT NULL,
    ls_codart  TEXT COLLATE NOCASE NOT NULL,
    ls_prz1    REAL NOT NULL DEFAULT 0,
    ls_prz2    REAL NOT NULL DEFAULT 0,
    ls_prz3    REAL NOT NULL DEFAULT 0,
    ls_prz4    REAL NOT NULL DEFAULT 0,
    ls_dadata1 DATETIME,
    ls_dadata2 DATETIME,
    ls_dadata3 DATETIME,
    ls_dadata4 DATETIME,
    PRIMARY KEY (codditt, ls_codart)
);
