-- Stands in for the database of the Manager program (another program, not part of TelviMex.Mail),
-- reached through db.Fremd: only the tables and columns TelviMex.Mail reads or writes. MariaDB;
-- safe to run again.

CREATE TABLE IF NOT EXISTS adressen (
  adresse INT AUTO_INCREMENT PRIMARY KEY,
  Name1 VARCHAR(255),
  `E-Mail` VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS Ansprechpartner (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  adresse INT,
  EMail VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

-- Art 4: e-mail. Erfasst and Uhrzeit both hold the time the mail was sent.
CREATE TABLE IF NOT EXISTS Dokument (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Adresse INT,
  Mitarbeiter INT,
  Titel VARCHAR(1000),
  Dateiname VARCHAR(1000),
  Erfasst DATETIME,
  Uhrzeit DATETIME,
  Bemerkung LONGTEXT,
  Art INT
) DEFAULT CHARSET=utf8mb4;
