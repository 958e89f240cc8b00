-- The settings database at version 1. The program lifts it to the current version on start
-- (OofDb.MakeDataBaseUpdate). Make it beside Update4to5.exe with: sqlite3 ci-oof.mdb < ci-oof.sql
-- Text columns compare without regard to case (COLLATE NOCASE), as Jet does.
CREATE TABLE Preferences (
  id INTEGER PRIMARY KEY,
  dbVersion LONG,
  Adminpass TEXT(255) COLLATE NOCASE,
  Name TEXT(255) COLLATE NOCASE,
  EMail TEXT(255) COLLATE NOCASE,
  ExchangeServer TEXT(255) COLLATE NOCASE,
  ExchangeUser TEXT(255) COLLATE NOCASE,
  [PassWord] TEXT(255) COLLATE NOCASE,
  Domain TEXT(255) COLLATE NOCASE,
  IsExchange2007 BIT NOT NULL DEFAULT 0,
  UseSSL BIT NOT NULL DEFAULT 0,
  Username TEXT(255) COLLATE NOCASE,
  Quantity LONG,
  MDate DATETIME,
  Maintenance LONG,
  Serial TEXT(255) COLLATE NOCASE,
  Dayfinder LONG,
  StartDayOfWeek LONG,
  DaysOfWeek LONG,
  SetOnly BIT NOT NULL DEFAULT 0
);

CREATE TABLE Users (
  id INTEGER PRIMARY KEY,
  UserName TEXT(255) COLLATE NOCASE,
  Language TEXT(255) COLLATE NOCASE
);

CREATE TABLE UserProperties (
  id INTEGER PRIMARY KEY,
  sAMAccountName TEXT(255) COLLATE NOCASE,
  cioofFrom DATETIME,
  cioofTo DATETIME,
  Forward TEXT(255) COLLATE NOCASE,
  ToMeToo BIT NOT NULL DEFAULT 0,
  Notes TEXT(255) COLLATE NOCASE
);

CREATE TABLE Groups (
  id INTEGER PRIMARY KEY,
  Groupname TEXT(255) COLLATE NOCASE,
  OOFTemplate TEXT(255) COLLATE NOCASE,
  Priority LONG
);

CREATE TABLE ToofUsers (
  id INTEGER PRIMARY KEY,
  Users TEXT(255) COLLATE NOCASE
);

-- Version 1 kept both passwords in plain text; the update encrypts them.
INSERT INTO Preferences (id, dbVersion, Adminpass, Name, EMail, ExchangeServer, ExchangeUser, [PassWord], Domain,
  IsExchange2007, UseSSL, Username, Quantity, MDate, Maintenance, Serial, Dayfinder, StartDayOfWeek, DaysOfWeek, SetOnly)
VALUES (1, 1, 'admin', 'Administrator', 'admin@example.test', '127.0.0.1', 'Administrator', 'Admin#2024', 'example.test',
  1, 0, '', 10, '2010-01-01', 1, '', 30, 0, 5, 0);
