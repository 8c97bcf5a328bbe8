-- STAND-IN data: the Access database GestGare.mdb that ElencoGare reads (an SQLite file for stubs/AccessEngine).
CREATE TABLE programma (
  Anno TEXT COLLATE NOCASE, Gara INT, Denominazione1 TEXT COLLATE NOCASE, Specialita TEXT COLLATE NOCASE,
  Data_Inizio DATE, Data_Fine DATE, Annullata INT);
INSERT INTO programma VALUES ('2025', 7, 'Gran Premio di Primavera', 'FO', '2025-04-12', '2025-04-13', 0);
INSERT INTO programma VALUES ('2025', 12, 'Coppa Annullata', 'SK', '2025-06-01', '2025-06-01', 1);
INSERT INTO programma VALUES ('2026', 3, 'Trofeo d''Inverno', 'DT', '2026-01-18', '2026-01-18', 0);
INSERT INTO programma VALUES ('2026', 15, 'Campionato Regionale', 'FO', '2026-12-15', '2026-12-17', 0);
