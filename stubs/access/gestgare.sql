-- STAND-IN data: the local competition database (Access/Jet on Windows) as an SQLite file for
-- stubs/AccessEngine, dated around today. Competition 15 (FO, field 1) and 16 (DT, field 2) run today.
-- Column order matters where the code reads by position (SELECT *).
CREATE TABLE ACQBOX (CAMPO INT, Abilitato INT, Porta TEXT, Indirizzo TEXT, Tipo TEXT, Note1 TEXT, Note2 TEXT, Sospensione INT);
INSERT INTO ACQBOX VALUES (1,1,'','','','','',0),(2,1,'','','','','',NULL),(3,0,'','','','','',0),(4,1,'','','','','',0);
CREATE TABLE TabCartucce (Codice TEXT COLLATE NOCASE, Descrizione TEXT COLLATE NOCASE);
INSERT INTO TabCartucce VALUES ('C1','Cartuccia 24 g'),('C2','Cartuccia 28 g');
CREATE TABLE TabFucili (Codice TEXT COLLATE NOCASE, Descrizione TEXT COLLATE NOCASE);
INSERT INTO TabFucili VALUES ('F1','Sovrapposto'),('F2','Semiautomatico');
CREATE TABLE TabSpecialita (Codice TEXT COLLATE NOCASE, Descrizione TEXT COLLATE NOCASE);
INSERT INTO TabSpecialita VALUES ('FO','FOSSA OLIMPICA'),('DT','DOUBLE TRAP');
CREATE TABLE PROGRAMMA (Anno TEXT COLLATE NOCASE, Gara INT, Denominazione1 TEXT COLLATE NOCASE, Denominazione2 TEXT COLLATE NOCASE,
  Tipo_Competizione TEXT COLLATE NOCASE, Specialita TEXT COLLATE NOCASE, Nome_Societa TEXT COLLATE NOCASE, Localita TEXT COLLATE NOCASE,
  Provincia TEXT COLLATE NOCASE, Data_Inizio DATE, Data_Fine DATE, CampoAN TEXT COLLATE NOCASE, Gara_Scorrere TEXT COLLATE NOCASE, N_Campi INT,
  Campo1 TEXT, Campo2 TEXT, Campo3 TEXT, Campo4 TEXT, Campo5 TEXT, Campo6 TEXT, Campo7 TEXT, Campo8 TEXT,
  Campo9 TEXT, Campo10 TEXT, Campo11 TEXT, Campo12 TEXT, Campo13 TEXT, Campo14 TEXT, Campo15 TEXT, Campo16 TEXT,
  N_Serie_1 INT, N_Serie_2 INT, N_Serie_3 INT, CodiceEvento TEXT, DoppiettoPC INT, OrariOnLine INT, piattelliserie INT, Annullata INT);
INSERT INTO PROGRAMMA VALUES (strftime('%Y','now'), 15, 'Gran Premio Live', 'Prova regionale', 'GP', 'FO', 'Tiro a Volo Esempio', 'Lonato', 'BS',
  date('now'), date('now','+1 day'), 'N', 'N', 1, '1','0','0','0','0','0','0','0','0','0','0','0','0','0','0','0', 3, 2, 0, 'EV15', 0, 1, 25, 0);
INSERT INTO PROGRAMMA VALUES (strftime('%Y','now'), 16, 'Coppa Double', '', 'CP', 'DT', 'Tiro a Volo Esempio', 'Lonato', 'BS',
  date('now'), date('now'), 'N', 'N', 1, '0','1','0','0','0','0','0','0','0','0','0','0','0','0','0','0', 2, 0, 0, 'EV16', 0, 0, 25, 0);
CREATE TABLE BATTERIE (Anno TEXT COLLATE NOCASE, Gara INT, Giorno TEXT, Campo INT, Batteria INT, Squadra INT, Serie TEXT COLLATE NOCASE,
  Orario TEXT, BatteriaInternet TEXT, MatPom TEXT, GruppoFinaleISSF TEXT, flag_stato INT, Flag_Risultati INT, Flag_Nomi INT,
  Progressivo1 INT, Progressivo2 INT, Progressivo3 INT, Progressivo4 INT, Progressivo5 INT, Progressivo6 INT,
  Reiscrizione1 TEXT, Reiscrizione2 TEXT, Reiscrizione3 TEXT, Reiscrizione4 TEXT, Reiscrizione5 TEXT, Reiscrizione6 TEXT,
  Serie1 TEXT, Serie2 TEXT, Serie3 TEXT, Serie4 TEXT, Serie5 TEXT, Serie6 TEXT,
  BuoniPrec1 INT, BuoniPrec2 INT, BuoniPrec3 INT, BuoniPrec4 INT, BuoniPrec5 INT, BuoniPrec6 INT);
INSERT INTO BATTERIE VALUES (strftime('%Y','now'), 15, '1', 1, 1, 1, '1', '09.00', '1', 'M', '', 1, 1, 1, 1, 2, 3, NULL, NULL, NULL,
  '0', '0', '0', NULL, NULL, NULL, '1', '1', '1', NULL, NULL, NULL, 0, 0, 0, NULL, NULL, NULL);
INSERT INTO BATTERIE VALUES (strftime('%Y','now'), 16, '1', 2, 1, 1, '1', '09.30', '1', 'M', '', 1, 1, 1, 4, 5, NULL, NULL, NULL, NULL,
  '0', '0', NULL, NULL, NULL, NULL, '1', '1', NULL, NULL, NULL, NULL, 0, 0, NULL, NULL, NULL, NULL);
CREATE TABLE ISCRIZIONI (Anno TEXT COLLATE NOCASE, Gara INT, Progressivo INT, Reiscrizione TEXT, Codice TEXT, Cognome_Nome TEXT COLLATE NOCASE,
  Tessera TEXT, Data_Nascita DATE, Nazione TEXT, Categoria TEXT, Qualifica TEXT, Squadra TEXT, Cat_Squadra TEXT, Fucile TEXT,
  Cartucce TEXT, Calibro TEXT, BibNumber INT, ID_ShootingData INT,
  Class_Spec1 TEXT, Class_Spec2 TEXT, Class_Spec3 TEXT, Class_Spec4 TEXT, Class_Spec5 TEXT, Class_Spec6 TEXT, Class_Spec7 TEXT,
  Class_Spec8 TEXT, Class_Spec9 TEXT, N_Posizione1 INT, N_Posizione2 INT, N_Posizione3 INT, N_PosizioneF INT,
  Pettorale1 INT, Pettorale2 INT, Pettorale3 INT, PettoraleF INT, PettSemiFinale INT, PettFinale INT);
INSERT INTO ISCRIZIONI VALUES
  (strftime('%Y','now'), 15, 1, '0', 'T001', 'ROSSI MARIO', '1001', '1980-05-04', 'ITA', 'EC', 'SEN', 'TAV ESEMPIO', 'A', 'F1', 'C1', '12', 101, NULL,
   '', '', '', '', '', '', '', '', '', 1, 1, NULL, NULL, 101, 101, NULL, NULL, NULL, NULL),
  (strftime('%Y','now'), 15, 2, '0', 'T002', 'BIANCHI LUCA', '1002', '1975-11-20', 'ITA', '1', 'SEN', 'TAV ESEMPIO', 'A', 'F2', 'C2', '12', 102, NULL,
   '', '', '', '', '', '', '', '', '', 2, 2, NULL, NULL, 102, 102, NULL, NULL, NULL, NULL),
  (strftime('%Y','now'), 15, 3, '0', 'T003', 'VERDI ANNA', '1003', NULL, 'ITA', '2', 'LAD', 'TAV ESEMPIO', 'A', 'F1', 'C1', '20', 103, NULL,
   '', '', '', '', '', '', '', '', '', 3, 3, NULL, NULL, 103, 103, NULL, NULL, NULL, NULL),
  (strftime('%Y','now'), 16, 4, '0', 'T004', 'NERI PAOLO', '1004', '1990-02-02', 'ITA', 'EC', 'SEN', 'TAV LAGO', 'B', 'F1', 'C1', '12', 201, NULL,
   '', '', '', '', '', '', '', '', '', 1, 1, NULL, NULL, 201, 201, NULL, NULL, NULL, NULL),
  (strftime('%Y','now'), 16, 5, '0', 'T005', 'GIALLI ELSA', '1005', '1988-07-30', 'ITA', '1', 'LAD', 'TAV LAGO', 'B', 'F2', 'C2', '12', 202, NULL,
   '', '', '', '', '', '', '', '', '', 2, 2, NULL, NULL, 202, 202, NULL, NULL, NULL, NULL);
-- Series 1 (ordinary or DT), the letter series I, barrage and americano; RISULTATI2 holds the ISSF series W.
CREATE TABLE RISULTATI (Anno TEXT COLLATE NOCASE, Gara INT, Progressivo INT, Reiscrizione TEXT, Serie1_1 TEXT, Serie1_2 TEXT, Buoni1 INT, Zeri1 INT, Serie2_1 TEXT, Serie2_2 TEXT, Buoni2 INT, Zeri2 INT, Serie3_1 TEXT, Serie3_2 TEXT, Buoni3 INT, Zeri3 INT, Serie4_1 TEXT, Serie4_2 TEXT, Buoni4 INT, Zeri4 INT, Serie5_1 TEXT, Serie5_2 TEXT, Buoni5 INT, Zeri5 INT, Serie6_1 TEXT, Serie6_2 TEXT, Buoni6 INT, Zeri6 INT, Serie7_1 TEXT, Serie7_2 TEXT, Buoni7 INT, Zeri7 INT, Serie8_1 TEXT, Serie8_2 TEXT, Buoni8 INT, Zeri8 INT, SerieF_1 TEXT, SerieF_2 TEXT, BuoniF INT, ZeriF INT, SerieI_1 TEXT, SerieI_2 TEXT, BuoniI INT, ZeriI INT, SerieJ_1 TEXT, SerieJ_2 TEXT, BuoniJ INT, ZeriJ INT, SerieK_1 TEXT, SerieK_2 TEXT, BuoniK INT, ZeriK INT, SerieL_1 TEXT, SerieL_2 TEXT, BuoniL INT, ZeriL INT, SerieM_1 TEXT, SerieM_2 TEXT, BuoniM INT, ZeriM INT, SerieS_1 TEXT, SerieS_2 TEXT, BuoniS INT, ZeriS INT, SerieV_1 TEXT, SerieV_2 TEXT, BuoniV INT, ZeriV INT, SerieA_1 TEXT, SerieA_2 TEXT, BuoniA INT, ZeriA INT, SerieB_1 TEXT, SerieB_2 TEXT, BuoniB INT, ZeriB INT, SerieQ_1 TEXT, SerieQ_2 TEXT, BuoniQ INT, ZeriQ INT, PosizioneI INT, PosizioneJ INT, PosizioneK INT, PosizioneL INT, PosizioneM INT, PosizioneS INT, Barrage INT, Americano1 INT);
INSERT INTO RISULTATI VALUES
  (strftime('%Y','now'), 15, 1, '0', '1111011111111101111111110', '', 22, 3, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '1111111111', '', 10, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, 1, NULL, NULL, NULL, NULL, NULL, 3, 5),
  (strftime('%Y','now'), 15, 2, '0', '1111111111111111111111111', '', 25, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '1010', '', 2, 2, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, 2, NULL, NULL, NULL, NULL, NULL, 2, 0),
  (strftime('%Y','now'), 15, 3, '0', '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, NULL, NULL, NULL, NULL, NULL, NULL, 0, 0),
  (strftime('%Y','now'), 16, 4, '0', '11101010111111', '', 11, 3, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, NULL, NULL, NULL, NULL, NULL, NULL, 0, 0),
  (strftime('%Y','now'), 16, 5, '0', '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, NULL, NULL, NULL, NULL, NULL, NULL, 0, 0);
CREATE TABLE RISULTATI2 (Anno TEXT COLLATE NOCASE, Gara INT, Progressivo INT, Reiscrizione TEXT, SerieC_1 TEXT, SerieC_2 TEXT, BuoniC INT, ZeriC INT, SerieD_1 TEXT, SerieD_2 TEXT, BuoniD INT, ZeriD INT, SerieE_1 TEXT, SerieE_2 TEXT, BuoniE INT, ZeriE INT, SerieW_1 TEXT, SerieW_2 TEXT, BuoniW INT, ZeriW INT, SerieZ_1 TEXT, SerieZ_2 TEXT, BuoniZ INT, ZeriZ INT, S_OFFSEMI INT, S_OFFSEMIOK INT, S_OFFFINALE INT, S_OFFFINALEOK INT, InizioISSF INT);
INSERT INTO RISULTATI2 VALUES (strftime('%Y','now'), 15, 1, '0', '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '1111011111', '', 9, 1, '', '', 0, 0, 0, 0, 0, 0, 1), (strftime('%Y','now'), 15, 2, '0', '', '', 0, 0, '', '', 0, 0, '', '', 0, 0, '0111111111', '', 9, 1, '', '', 0, 0, 0, 0, 0, 0, 1);
-- Competition 15's squads of the letter series I, of the barrage (A) and of the ISSF series W.
INSERT INTO BATTERIE (Anno, Gara, Giorno, Campo, Batteria, Squadra, Serie, Orario, BatteriaInternet, MatPom, GruppoFinaleISSF, flag_stato,
  Flag_Risultati, Flag_Nomi, Progressivo1, Progressivo2, Reiscrizione1, Reiscrizione2, Serie1, Serie2) VALUES
  (strftime('%Y','now'), 15, '1', 1, 2, 2, 'I', '10.00', '2', 'M', '', 1, 1, 1, 1, 2, '0', '0', 'I', 'I'),
  (strftime('%Y','now'), 15, '1', 1, 3, 3, 'A', '11.00', '3', 'M', '', 1, 1, 1, 1, 2, '0', '0', 'A', 'A'),
  (strftime('%Y','now'), 15, '1', 1, 4, 4, 'W', '12.00', '4', 'P', '1', 1, 1, 1, 1, 2, '0', '0', 'W', 'W');
-- Rankings of competition 15: group 0 (general), group 1 (a category) and the team group 300.
CREATE TABLE CLASSIFICHE (Anno TEXT COLLATE NOCASE, Gara INT, Cod_Gruppo INT, Posizione INT, Nome TEXT, Reiscrizione TEXT, Totale INT, Tot_Qualifica INT, Tot_Finale INT, Serie1 INT, Serie2 INT, Serie3 INT, Serie4 INT, Serie5 INT, Serie6 INT, Serie7 INT, Serie8 INT, SerieF INT, Barrage1 INT, Barrage2 INT, Barrage3 INT, Americano1 INT, Americano2 INT, Americano3 INT, Progressivo1 INT, Reiscrizione1 TEXT, Progressivo2 INT, Reiscrizione2 TEXT, Progressivo3 INT, Reiscrizione3 TEXT, Progressivo4 INT, Reiscrizione4 TEXT, Progressivo5 INT, Reiscrizione5 TEXT, Progressivo6 INT, Reiscrizione6 TEXT, Descrizione TEXT);
INSERT INTO CLASSIFICHE VALUES
  (strftime('%Y','now'), 15, 0, 1, 'BIANCHI LUCA', '0', 25, 25, NULL, 25, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 0, 0, 0, 0, 0, 2, '0', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 'GENERALE INDIVIDUALE'),
  (strftime('%Y','now'), 15, 0, 2, 'ROSSI MARIO', '0', 22, NULL, NULL, 22, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 3, 0, 0, 5, 0, 0, 1, '0', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 'GENERALE INDIVIDUALE'),
  (strftime('%Y','now'), 15, 0, 3, 'VERDI ANNA', '0', 0, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 0, 0, 0, 0, 0, 3, '0', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 'GENERALE INDIVIDUALE'),
  (strftime('%Y','now'), 15, 1, 1, 'ROSSI MARIO', '0', 22, 22, NULL, 22, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 0, 0, 0, 0, 0, 1, '0', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 'CATEGORIA ECCELLENZA'),
  (strftime('%Y','now'), 15, 300, 1, 'TAV ESEMPIO', '0', 47, 47, NULL, 47, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 5, 0, 0, 7, 0, 0, 1, '0', 2, '0', 3, '0', NULL, NULL, NULL, NULL, NULL, NULL, 'SQUADRE');
CREATE TABLE GRUPPICLASSIFICHE (Anno TEXT COLLATE NOCASE, Gara INT, Gruppo INT, Descrizione TEXT, TipoFinale TEXT, Cat1 TEXT, Cat2 TEXT, Cat3 TEXT, Cat4 TEXT, Cat5 TEXT, Cat6 TEXT, Cat7 TEXT, Cat8 TEXT, Cat9 TEXT, Cat10 TEXT, Cat11 TEXT, Cat12 TEXT, Cat13 TEXT, Cat14 TEXT, Cat15 TEXT, Cat16 TEXT, Cat17 TEXT, Cat18 TEXT, Cat19 TEXT, Cat20 TEXT, Cat21 TEXT, Cat22 TEXT, Cat23 TEXT, Cat24 TEXT, Cat25 TEXT, Cat26 TEXT, Cat27 TEXT, Cat28 TEXT, Cat29 TEXT, Cat30 TEXT, Cat31 TEXT, Cat32 TEXT, Cat33 TEXT, Cat34 TEXT, Cat35 TEXT, Cat36 TEXT, Cat37 TEXT, Cat38 TEXT, Cat39 TEXT, Cat40 TEXT, Cat41 TEXT, Cat42 TEXT, Cat43 TEXT, Cat44 TEXT, Cat45 TEXT, Cat46 TEXT, Cat47 TEXT, Cat48 TEXT, Cat49 TEXT, Cat50 TEXT, Qua1 TEXT, Qua2 TEXT, Qua3 TEXT, Qua4 TEXT, Qua5 TEXT, Qua6 TEXT, Qua7 TEXT, Qua8 TEXT, Qua9 TEXT, Qua10 TEXT, Qua11 TEXT, Qua12 TEXT, Qua13 TEXT, Qua14 TEXT, Qua15 TEXT, Qua16 TEXT, Qua17 TEXT, Qua18 TEXT, Qua19 TEXT, Qua20 TEXT, Qua21 TEXT, Qua22 TEXT, Qua23 TEXT, Qua24 TEXT, Qua25 TEXT, Qua26 TEXT, Qua27 TEXT, Qua28 TEXT, Qua29 TEXT, Qua30 TEXT, Qua31 TEXT, Qua32 TEXT, Qua33 TEXT, Qua34 TEXT, Qua35 TEXT, Qua36 TEXT, Qua37 TEXT, Qua38 TEXT, Qua39 TEXT, Qua40 TEXT, Qua41 TEXT, Qua42 TEXT, Qua43 TEXT, Qua44 TEXT, Qua45 TEXT, Qua46 TEXT, Qua47 TEXT, Qua48 TEXT, Qua49 TEXT, Qua50 TEXT);
INSERT INTO GRUPPICLASSIFICHE VALUES (strftime('%Y','now'), 15, 1, 'CATEGORIA ECCELLENZA', '', 'EC', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', 'SEN', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', ''),
  (strftime('%Y','now'), 15, 300, 'SQUADRE', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '');
