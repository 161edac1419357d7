-- Stand-in for SQL Server: the ERP's archive database (archivio procedure), with only the tables
-- and columns that OpPreliminari reads. Text compares case-insensitively, as SQL Server's default
-- collation does.
CREATE TABLE IF NOT EXISTS REGEDIT (
    re_pc       TEXT COLLATE NOCASE NOT NULL,
    re_user     TEXT COLLATE NOCASE NOT NULL,
    re_software TEXT COLLATE NOCASE NOT NULL,
    re_profil   TEXT COLLATE NOCASE NOT NULL,
    re_detail   TEXT COLLATE NOCASE NOT NULL,
    re_nomprop  TEXT COLLATE NOCASE NOT NULL,
    re_valprop  TEXT
);
CREATE TABLE IF NOT EXISTS RELEASE (
    rel_sw    TEXT COLLATE NOCASE NOT NULL,
    rel_maior INTEGER,
    rel_minor INTEGER
);
CREATE TABLE IF NOT EXISTS AZIENDE (
    AzCodaz       TEXT COLLATE NOCASE NOT NULL PRIMARY KEY,
    AzDescr       TEXT,
    AzSubdatatype TEXT COLLATE NOCASE,
    Az_adoconnect TEXT
);
