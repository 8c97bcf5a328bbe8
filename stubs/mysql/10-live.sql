-- STAND-IN schema of the live-results MySQL server (one place for it): the licence-code database of the
-- stand-in data (GG01) and `impostazioni`, with the tables and columns the jobs use. Tables that LOAD DATA
-- fills without a column list keep the order of the files' fields. `programma` lacks DoppiettoPC and
-- `iscrizioni` lacks IDShootingData: the program adds them at start. Also the local EP0001 database (its tables
-- and rows: stubs/ep0001.sql).
CREATE DATABASE IF NOT EXISTS GG01;
USE GG01;
CREATE TABLE IF NOT EXISTS programma (
  Anno INT NOT NULL, Gara INT NOT NULL, Denominazione1 VARCHAR(100), Denominazione2 VARCHAR(100),
  TipoCompetizione VARCHAR(20), DescrizioneSpecialita VARCHAR(20), Specialita VARCHAR(5), NomeSocieta VARCHAR(100),
  Localita VARCHAR(60), Provincia VARCHAR(5), DataInizio DATE, DataFine DATE, CampoAN VARCHAR(5), GaraScorrere VARCHAR(1),
  Orario1 VARCHAR(10), Orario2 VARCHAR(10), Orario3 VARCHAR(10), NCampi INT, SerieMax INT,
  UNIQUE KEY (Anno, Gara));
CREATE TABLE IF NOT EXISTS righecampo (Anno INT, Gara INT, Campo INT, ValoreCampo VARCHAR(10), UNIQUE KEY (Anno, Gara, Campo));
CREATE TABLE IF NOT EXISTS gruppiclassifiche (Anno INT, Gara INT, Gruppo INT, Descrizione VARCHAR(100), TipoFinale VARCHAR(10),
  UNIQUE KEY (Anno, Gara, Gruppo));
CREATE TABLE IF NOT EXISTS gruppiclassificheriga (Anno INT, Gara INT, Gruppo INT, Valore INT, Categoria VARCHAR(10), Qualifica VARCHAR(10),
  UNIQUE KEY (Anno, Gara, Gruppo, Valore));
CREATE TABLE IF NOT EXISTS gruppiclassifichesquadra (Anno INT, Gara INT, Gruppo INT, Descrizione VARCHAR(100), UNIQUE KEY (Anno, Gara, Gruppo));
CREATE TABLE IF NOT EXISTS gruppiclassifichesquadrariga (Anno INT, Gara INT, Gruppo INT);
CREATE TABLE IF NOT EXISTS classifichetestata (Anno INT, Gara INT, Gruppo INT, Posizione INT, Nome VARCHAR(100), Totale INT,
  Tot_Qualifica INT, Tot_Finale VARCHAR(10), Progressivo INT, Reiscrizione VARCHAR(5));
CREATE TABLE IF NOT EXISTS classificheriga (Anno INT, Gara INT, Gruppo INT, Posizione INT, Tipo INT, Numero INT, Valore INT);
CREATE TABLE IF NOT EXISTS classifichetestatasquadra (Anno INT, Gara INT, Gruppo INT, Posizione INT, Nome VARCHAR(100), Totale INT,
  Tot_Qualifica INT, Tot_Finale VARCHAR(10));
CREATE TABLE IF NOT EXISTS classificherigasquadra (Anno INT, Gara INT, Gruppo INT, Posizione INT, N INT, Progressivo INT, Reiscrizione VARCHAR(5));
CREATE TABLE IF NOT EXISTS classificasquadraserie (Anno INT, Gara INT, Nome VARCHAR(100), Tipo INT, Numero INT, Valore INT);
CREATE TABLE IF NOT EXISTS iscrizioni (
  Anno INT, Gara INT, ProgressivoIscr INT, Reiscrizione VARCHAR(5), Codice VARCHAR(20), CognomeNome VARCHAR(100), Tessera VARCHAR(20),
  DataNascita DATE, Nazione VARCHAR(5), Categoria VARCHAR(10), Qualifica VARCHAR(10), Squadra VARCHAR(60), CatSquadra VARCHAR(10),
  Fucile VARCHAR(10), Cartucce VARCHAR(10), Calibro VARCHAR(10), BibNumber INT,
  UNIQUE KEY (Anno, Gara, ProgressivoIscr, Reiscrizione));
CREATE TABLE IF NOT EXISTS iscrizioniclassspec (Anno INT, Gara INT, ProgressivoIscr INT, Reiscrizione VARCHAR(5), NumeroClassSpec INT,
  Valore VARCHAR(20), UNIQUE KEY (Anno, Gara, ProgressivoIscr, Reiscrizione, NumeroClassSpec));
CREATE TABLE IF NOT EXISTS cartucce (Codice VARCHAR(10) PRIMARY KEY, Descrizione VARCHAR(60));
CREATE TABLE IF NOT EXISTS fucili (Codice VARCHAR(10) PRIMARY KEY, Descrizione VARCHAR(60));
CREATE TABLE IF NOT EXISTS tiposerie (id INT PRIMARY KEY, Descrizione VARCHAR(20));
CREATE TABLE IF NOT EXISTS premi (Anno INT NOT NULL, Gara INT NOT NULL, CodiceGruppo INT NOT NULL, Progressivo INT NOT NULL,
  Reiscrizione INT NOT NULL, PRIMARY KEY (Anno, Gara, CodiceGruppo, Progressivo, Reiscrizione));
CREATE TABLE IF NOT EXISTS risultatitestata (
  Anno INT, Gara INT, DataG DATE, Giorno VARCHAR(2), Campo INT, Batteria INT, BatteriaInternet VARCHAR(10), Serie VARCHAR(2),
  Orario VARCHAR(10), Squadra INT, MattinaPomeriggio VARCHAR(2), GruppoFinaleISSF VARCHAR(10),
  Progressivo INT AUTO_INCREMENT PRIMARY KEY);
CREATE TABLE IF NOT EXISTS risultatiriga (
  Progressivo INT, ProgressivoIscr INT, Reiscrizione VARCHAR(5), Posizione INT, Pettorale INT, Piattelli VARCHAR(60) NOT NULL DEFAULT '',
  TotaleBuoni INT, RisultatoPrecedente INT, TotalePiattelli INT, Flag1 INT, Flag2 INT, Flag3 INT, FlagS INT, FlagStato INT,
  UNIQUE KEY (Progressivo, ProgressivoIscr, Reiscrizione));

CREATE DATABASE IF NOT EXISTS impostazioni;
USE impostazioni;
CREATE TABLE IF NOT EXISTS aggiornamentitestata (progressivo INT PRIMARY KEY, Descrizione VARCHAR(100));
CREATE TABLE IF NOT EXISTS programmaglobale (CodiceSocieta VARCHAR(10), Anno INT, Gara INT, DataInizio DATE, DataFine DATE,
  EventCode VARCHAR(20), Specialita VARCHAR(5), UNIQUE KEY (CodiceSocieta, Anno, Gara));
CREATE TABLE IF NOT EXISTS visualizzaorari (codice VARCHAR(10), anno INT, gara INT, Visualizza VARCHAR(1), UNIQUE KEY (codice, anno, gara));
CREATE TABLE IF NOT EXISTS lucchetti (CodiceSocieta VARCHAR(10), Anno INT, Gara INT, Tipo VARCHAR(2), DataOra DATETIME, Descrizione VARCHAR(200));
CREATE TABLE IF NOT EXISTS storicopdfodt (CodiceSocieta VARCHAR(10), Anno INT, Gara INT, Giorno INT, Pdf VARCHAR(100),
  UNIQUE KEY (CodiceSocieta, Anno, Gara, Giorno));
CREATE TABLE IF NOT EXISTS societa (Codice VARCHAR(10) PRIMARY KEY, Denominazione VARCHAR(100), Localita VARCHAR(60));

CREATE DATABASE IF NOT EXISTS EP0001;
CREATE USER IF NOT EXISTS 'epuser'@'localhost' IDENTIFIED BY '<password>';
CREATE USER IF NOT EXISTS 'epuser'@'127.0.0.1' IDENTIFIED BY '<password>';
GRANT ALL PRIVILEGES ON EP0001.* TO 'epuser'@'localhost';
GRANT ALL PRIVILEGES ON EP0001.* TO 'epuser'@'127.0.0.1';
