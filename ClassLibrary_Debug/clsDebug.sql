-- Tables of the database that clsDebug logs to (UseDB = True).
-- clsDebug writes both Prozesse and prozesse: the server must ignore the case of table names
-- (lower_case_table_names=1).
CREATE TABLE prozesse (
  ProzessID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Rechner VARCHAR(255),
  Startzeit DATETIME,
  Programm VARCHAR(255),
  Endzeit DATETIME,
  Kategorie VARCHAR(255),
  Dokar VARCHAR(255),
  Doknr VARCHAR(255),
  Dokvr VARCHAR(255),
  Doktl VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE meldungen (
  ProzessID INT NOT NULL,
  LogEbene INT,
  Zeitpunkt DATETIME,
  Meldungsart VARCHAR(255),
  Meldungstext VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;
