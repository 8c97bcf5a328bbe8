-- STAND-IN data: the society register C:\GestGare\fennotro\societa.mdb (Access; SQLite for stubs/AccessEngine).
CREATE TABLE Anagra (Codice TEXT, Denominazione TEXT, Localita TEXT);
INSERT INTO Anagra VALUES ('GG01', 'Tiro a Volo Esempio', 'Lonato'), ('GG02', 'TAV Lago', 'Desenzano'), ('GG03', 'TAV Colle', 'Brescia');
