-- ValvoVex DMZ's database: the tables and columns the code reads or writes, and the rows every
-- install has. Loaded by start.sh into a MariaDB started with lower_case_table_names=1.

CREATE TABLE institutions (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  DefaultInst TINYINT NOT NULL DEFAULT 0,
  Hostname VARCHAR(255) NOT NULL DEFAULT ''
);

CREATE TABLE users (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Username VARCHAR(255) NOT NULL UNIQUE,
  LoginName VARCHAR(255) NOT NULL DEFAULT '',
  InstID INT NOT NULL DEFAULT 0,
  Permission INT NOT NULL DEFAULT 10,
  FullName VARCHAR(255) NOT NULL DEFAULT '',
  Email VARCHAR(255) NOT NULL DEFAULT '',
  Salt VARCHAR(64) NOT NULL DEFAULT '',
  Password VARCHAR(128) NOT NULL DEFAULT '',
  Status VARCHAR(20) NOT NULL DEFAULT 'active',
  MustChangePassword TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE schemes (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  Stylesheet VARCHAR(255) NOT NULL DEFAULT ''
);

-- The default organisation.
INSERT INTO institutions (ID, Name, DefaultInst) VALUES (1, 'Default Organization', 1);
INSERT INTO schemes (ID, Name, Stylesheet) VALUES (1, 'Standard', 'standard.css');
