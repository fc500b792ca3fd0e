-- Baza de date VELLELOR: tabelele, structura tipurilor de mesaj VISTAOTD1 si PAMDRO si
-- procedura VELLELOR_UpdatePartsPrice.
CREATE TABLE Capitole (Id INT PRIMARY KEY, Cod NVARCHAR(20), Denumire NVARCHAR(100));
CREATE TABLE Segmente (Id INT PRIMARY KEY, IdCapitolT INT, IdSegmentParinte INT, Cod NVARCHAR(3), NivelSegment INT, EProprietate INT, IdCapitol INT);
CREATE TABLE Proprietati (Id INT PRIMARY KEY, IdSegment INT, Ordine INT, Denumire NVARCHAR(50), Dimensiune INT);
CREATE TABLE Dictionar (Id INT IDENTITY(1,1) PRIMARY KEY, IdDictionarParinte INT, IdCapitol INT, Descriere NVARCHAR(255));
CREATE TABLE DictionarProprietati (IdDictionar INT, IdProprietate INT, Valoare NVARCHAR(255));
CREATE TABLE Piese (CodPiesa NVARCHAR(15) PRIMARY KEY, Denumire NVARCHAR(100), Pret DECIMAL(18, 2));
GO
INSERT INTO Capitole (Id, Cod, Denumire) VALUES
(1, 'VISTAOTD1', 'Comenzi dealeri'), (2, 'D00', 'Comenzi'), (3, 'D10', 'Linii comanda'),
(4, 'PAMDRO', 'Preturi piese'), (5, 'P00', 'Liste de preturi'), (6, 'P10', 'Preturi');
-- Antetul merge in capitolul tipului, unde ExistaMesaj cauta mesajele.
INSERT INTO Segmente (Id, IdCapitolT, IdSegmentParinte, Cod, NivelSegment, EProprietate, IdCapitol) VALUES
(1, 1, 0, 'H00', 1, 0, 1), (2, 1, 1, 'D00', 2, 0, 2), (3, 1, 2, 'D10', 3, 0, 3),
(4, 1, 3, 'D11', 4, 1, 3), (5, 1, 1, 'D99', 2, 0, 1), (6, 1, 0, 'H99', 1, 0, 1),
(7, 4, 0, 'H00', 1, 0, 4), (8, 4, 7, 'P00', 2, 0, 5), (9, 4, 8, 'P10', 3, 0, 6),
(10, 4, 7, 'P99', 2, 0, 4), (11, 4, 0, 'H99', 1, 0, 4);
INSERT INTO Proprietati (Id, IdSegment, Ordine, Denumire, Dimensiune) VALUES
(1, 1, 1, 'COD_SEGMENT', 3), (2, 1, 2, 'EXPEDITOR', 13), (3, 1, 3, 'DESTINATAR', 13),
(4, 1, 4, 'TIP_MESAJ', 14), (5, 1, 5, 'DATA', 8), (6, 1, 6, 'ORA', 6),
(7, 1, 7, 'NR_MESAJ', 6), (8, 1, 8, 'VERSIUNE', 3), (9, 1, 9, 'DEALER', 6),
(10, 2, 1, 'COD_SEGMENT', 3), (11, 2, 2, 'NR_COMANDA', 10), (12, 2, 3, 'AFISARE', 30),
(13, 3, 1, 'COD_SEGMENT', 3), (14, 3, 2, 'COD_PIESA', 15), (15, 3, 3, 'CANTITATE', 5), (16, 3, 4, 'AFISARE', 30),
(17, 4, 1, 'COD_SEGMENT', 3), (18, 4, 2, 'OBSERVATII', 40),
(19, 5, 1, 'COD_SEGMENT', 3), (20, 6, 1, 'COD_SEGMENT', 3),
(21, 7, 1, 'COD_SEGMENT', 3), (22, 7, 2, 'EXPEDITOR', 13), (23, 7, 3, 'DESTINATAR', 13),
(24, 7, 4, 'TIP_MESAJ', 14), (25, 7, 5, 'DATA', 8), (26, 7, 6, 'ORA', 6),
(27, 7, 7, 'NR_MESAJ', 6), (28, 7, 8, 'VERSIUNE', 3), (29, 7, 9, 'DEALER', 6),
(30, 8, 1, 'COD_SEGMENT', 3), (31, 8, 2, 'DATA_VALABILITATE', 8), (32, 8, 3, 'AFISARE', 30),
(33, 9, 1, 'COD_SEGMENT', 3), (34, 9, 2, 'COD_PIESA', 15), (35, 9, 3, 'PRET', 10), (36, 9, 4, 'AFISARE', 30),
(37, 10, 1, 'COD_SEGMENT', 3), (38, 11, 1, 'COD_SEGMENT', 3);
GO
-- Liniile de pret PAMDRO (P10) cu codul piesei, pretul si descrierea lor.
CREATE VIEW VELLELOR_LiniiPret AS
SELECT d.Id, c.Valoare AS CodPiesa, p.Valoare AS Pret, d.Descriere
FROM Dictionar d
JOIN DictionarProprietati c ON c.IdDictionar = d.Id
JOIN Proprietati pc ON pc.Id = c.IdProprietate AND pc.Denumire = 'COD_PIESA'
JOIN Segmente s ON s.Id = pc.IdSegment AND s.Cod = 'P10'
JOIN DictionarProprietati p ON p.IdDictionar = d.Id
JOIN Proprietati pp ON pp.Id = p.IdProprietate AND pp.Denumire = 'PRET';
GO
-- Fiecare piesa primeste pretul din cea mai noua linie a ei; piesele noi sunt adaugate.
CREATE PROCEDURE VELLELOR_UpdatePartsPrice AS
UPDATE Piese SET Pret = (SELECT l.Pret FROM VELLELOR_LiniiPret l WHERE l.Id = (SELECT MAX(m.Id) FROM VELLELOR_LiniiPret m WHERE m.CodPiesa = Piese.CodPiesa))
WHERE CodPiesa IN (SELECT CodPiesa FROM VELLELOR_LiniiPret);
INSERT INTO Piese (CodPiesa, Denumire, Pret)
SELECT l.CodPiesa, l.Descriere, l.Pret FROM VELLELOR_LiniiPret l
WHERE l.Id = (SELECT MAX(m.Id) FROM VELLELOR_LiniiPret m WHERE m.CodPiesa = l.CodPiesa)
AND l.CodPiesa NOT IN (SELECT CodPiesa FROM Piese);
