-- The Antil tower's own database, in SQLite's dialect: its drawers and what they hold.
CREATE TABLE IF NOT EXISTS ElencoCassetti (CassettoGUID TEXT PRIMARY KEY, Tipo TEXT);
CREATE TABLE IF NOT EXISTS ElencoContenutoCassetti (Cassetto TEXT, Locazione TEXT, Materiale TEXT, Spessore REAL, Larghezza REAL, Profondita REAL, Quantita INTEGER, Fornitore TEXT, Descrizione TEXT);
