-- The EDOKA tables that EDOKA_IL_Manuell reads and writes (PostgreSQL).
CREATE TABLE dokument (
    dokumentid varchar(22) PRIMARY KEY,
    dokumenttypnr integer NOT NULL,
    dokumentname varchar(255),
    dokument bytea,                                 -- the stored file; NULL while a barcode document is not scanned
    barcodenr varchar(50),                          -- barcode label number of a BCK document
    bpnummer varchar(20) NOT NULL DEFAULT '',
    personnummer varchar(20) NOT NULL DEFAULT '',
    dokumentdatum date NOT NULL DEFAULT current_date,
    dokument_statusnr integer NOT NULL DEFAULT 0    -- 0 while pending; then the status number it was archived with
);

CREATE TABLE dokument_attribut (
    dokumentid varchar(22) NOT NULL REFERENCES dokument,
    fieldname varchar(100) NOT NULL,
    fieldvalue varchar(255) NOT NULL
);

CREATE TABLE dokument_status (
    dokument_statusnr serial PRIMARY KEY,
    dokumentid varchar(22) NOT NULL REFERENCES dokument,
    status_bezeichnungnr integer NOT NULL
);

CREATE TABLE dokument_status_history (
    dokument_statusnr integer NOT NULL REFERENCES dokument_status,
    dokumentid varchar(22) NOT NULL REFERENCES dokument,
    erstellt timestamp NOT NULL DEFAULT now()
);

-- One row per document: the last answer of the IL and its error flag.
CREATE TABLE edoka_il_journal (
    dokumentid varchar(22) PRIMARY KEY REFERENCES dokument,
    response text NOT NULL,
    senderror varchar(1) NOT NULL,
    erstellt timestamp NOT NULL DEFAULT now()
);
