-- Ticket database of TelviMex.Mail for MariaDB/MySQL (server run with lower_case_table_names=1).
-- Every table and column that the SQL of src/*.vb and core/*.vb names. Safe to run again:
-- existing tables are left as they are.
-- Flags are TINYINT 0/1; IDs that point to no row are NULL.

CREATE TABLE IF NOT EXISTS Postfaecher (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Bezeichnung VARCHAR(255),
  Emailadresse VARCHAR(255),
  MailArchiv VARCHAR(1000),
  Mitarbeiter INT,
  Geloescht TINYINT DEFAULT 0,
  Posteingang_Protokoll VARCHAR(10),
  Posteingang_Server VARCHAR(255),
  Posteingang_Benutzer VARCHAR(255),
  Posteingang_Passwort VARCHAR(1000),
  Posteingang_Port INT,
  Posteingang_SSLAktiviert TINYINT DEFAULT 0,
  Posteingang_STARTSSL TINYINT DEFAULT 0,
  Postausgang_Server VARCHAR(255),
  Postausgang_Benutzer VARCHAR(255),
  Postausgang_Passwort VARCHAR(1000),
  Postausgang_Port INT,
  Postausgang_SSLAktiviert TINYINT DEFAULT 0,
  Regeln LONGTEXT,
  Emailvorlage INT,
  AutoImport TINYINT DEFAULT 0,
  AutoImport_Gruppen VARCHAR(1000),
  AutoImport_Mitarbeiter VARCHAR(1000),
  AutoResponseSenden TINYINT DEFAULT 0,
  AutoResponseVorlageID INT
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS Postfaecher2Mitarbeiter (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Postfach INT,
  Mitarbeiter INT,
  Gruppe INT
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS gruppen (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Bezeichnung VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS gruppen_mitarbeiter (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Gruppe INT,
  Mitarbeiter INT
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS mitarbeiter (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Fremd_ID INT,
  Vorname VARCHAR(255),
  Name VARCHAR(255),
  E_Mail VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS Emailordner (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  PostfachID INT,
  Sort INT,
  Bezeichnung VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS Emailordner_Filter (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  EmailordnerID INT,
  Absender VARCHAR(255),
  Betreff VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

-- Art: 0 Posteingang, 1 Postausgang, 2 Spam. Gesendet = 1: sent by this system.
CREATE TABLE IF NOT EXISTS Emails (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Postfach INT,
  UID VARCHAR(255),
  MessageID VARCHAR(1000),
  Art INT DEFAULT 0,
  Absender VARCHAR(1000),
  Betreff VARCHAR(1000),
  Inhalt LONGTEXT,
  Empfangen DATETIME,
  ArchivPfad VARCHAR(1000),
  Ordner INT,
  Gesendet TINYINT DEFAULT 0,
  Geloescht TINYINT DEFAULT 0,
  MitarbeiterID INT,
  AdresseID INT,
  KEY Emails_Postfach (Postfach)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS ticket (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  TicketNr INT,
  GUID VARCHAR(32),
  Bezeichnung VARCHAR(1000),
  Datum DATETIME,
  AdresseID INT,
  Status_ID INT
) DEFAULT CHARSET=utf8mb4;

-- Sub-tickets. Status is the progress ([FORTSCHRITT]), Erinnerung the due date ([TERMIN]),
-- Bemerkung the employee's answer as RTF.
CREATE TABLE IF NOT EXISTS tickets (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  TICKETID INT,
  Nr INT,
  Bezeichnung VARCHAR(1000),
  Adresse INT,
  Ansprechpartner INT,
  Bearbeiter INT,
  Email_empfaenger VARCHAR(1000),
  Email_CC VARCHAR(1000),
  Kontaktart INT,
  Bemerkung LONGTEXT,
  Status INT,
  Erinnerung DATETIME,
  KEY tickets_TICKETID (TICKETID)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS TicketTexte (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  TicketID INT,
  TicketsID INT,
  Datum DATETIME,
  VonHeader VARCHAR(1000),
  PlainText LONGTEXT,
  RtfText LONGTEXT,
  MailID INT,
  KEY TicketTexte_TicketsID (TicketsID)
) DEFAULT CHARSET=utf8mb4;

-- One row per employee (Mitarbeiter) or group (Gruppe) working on a sub-ticket (Tickets).
CREATE TABLE IF NOT EXISTS ticket_bearbeiter (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Tickets INT,
  Mitarbeiter INT,
  Gruppe INT
) DEFAULT CHARSET=utf8mb4;

-- Mail_EntryID: the Emails.ID of the mail the attachment came from, NULL for other files.
CREATE TABLE IF NOT EXISTS Ticket_Anhaenge (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Tickets_ID INT,
  Bezeichnung VARCHAR(1000),
  Identifikation VARCHAR(1000),
  Data LONGBLOB,
  Mail_EntryID VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS ticket_zeiten (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Ticket_ID INT,
  Tickets_ID INT,
  Datum_von DATETIME,
  Datum_bis DATETIME,
  Dauer TIME
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS Ticket_Status (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Bezeichnung VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS Mail_Vorlagen (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Bezeichnung VARCHAR(255),
  Betreff VARCHAR(1000),
  Absender VARCHAR(255),
  Inhalt LONGTEXT
) DEFAULT CHARSET=utf8mb4;

-- Local addresses; Fremd_ID is the Manager's adressen.adresse for addresses taken over from it.
CREATE TABLE IF NOT EXISTS adressen (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Fremd_ID INT,
  Art INT DEFAULT 0,
  Suchbegriff VARCHAR(255),
  Name VARCHAR(255),
  EMail VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS Ansprechpartner (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  adresse INT,
  Anrede VARCHAR(100),
  Vorname VARCHAR(255),
  Name VARCHAR(255),
  Abteilung VARCHAR(255),
  EMail VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;
