-- ValvoVex DMZ's database: the tables and columns the code reads or writes, and the rows every
-- install has. Loaded by start.sh into a MariaDB started with lower_case_table_names=1.

CREATE TABLE institutions (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  DefaultInst TINYINT NOT NULL DEFAULT 0,
  Hostname VARCHAR(255) NOT NULL DEFAULT '',
  BaseURL VARCHAR(255) NOT NULL DEFAULT '',
  StylesheetFile VARCHAR(255) NOT NULL DEFAULT '',
  MinCertKey INT NOT NULL DEFAULT 0,
  PackageFlags INT NOT NULL DEFAULT 0,
  LayoutWidth VARCHAR(20) NOT NULL DEFAULT '',
  LayoutWidthUnit VARCHAR(20) NOT NULL DEFAULT '',
  LayoutAlignment VARCHAR(20) NOT NULL DEFAULT '',
  GuestAccessSelfProvisionType INT NOT NULL DEFAULT 0,
  RequireUniqueFullNames INT NOT NULL DEFAULT 0,
  PassStrength INT NOT NULL DEFAULT 0,
  PassLength INT NOT NULL DEFAULT 0,
  MessagesCleanType INT NOT NULL DEFAULT 0,
  TempUserOpts INT NOT NULL DEFAULT 0,
  LangOrgDefault VARCHAR(20) NOT NULL DEFAULT '',
  EnforceMaxAttchDownloads INT NOT NULL DEFAULT 0,
  DefaultUserCustomMsgExpiration INT NOT NULL DEFAULT 0,
  DefaultOrgMaxDownloads INT NOT NULL DEFAULT 0,
  DefaultHomeFolderPath VARCHAR(255) NOT NULL DEFAULT '',
  AllowUsernameFromClientCert TINYINT NOT NULL DEFAULT 0,
  HTTPSingleSignOn TINYINT NOT NULL DEFAULT 0,
  HTTPSingleSignOnField TINYINT NOT NULL DEFAULT 0,
  AuthMethod INT NOT NULL DEFAULT 0,
  AllowPassChangeRequests TINYINT NOT NULL DEFAULT 0,
  SecBanner TEXT,
  MOTD TEXT,
  MessageUI INT NOT NULL DEFAULT 0,
  DefaultFTPCertRequired TINYINT NOT NULL DEFAULT 0,
  DefaultSSHCertRequired TINYINT NOT NULL DEFAULT 0,
  SchemeID INT NOT NULL DEFAULT 1,
  LangsOrgAllowed VARCHAR(255) NOT NULL DEFAULT 'en',
  FormResponsePath VARCHAR(1024) NOT NULL DEFAULT '',
  -- The key of the organisation's encrypted fields (SILUtility.DBFieldDecryptByOrg).
  DBFieldKey VARCHAR(64) NOT NULL DEFAULT (SHA2(UUID(), 256))
);

CREATE TABLE users (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Username VARCHAR(255) NOT NULL UNIQUE,
  LoginName VARCHAR(255) NOT NULL DEFAULT '',
  InstID INT NOT NULL DEFAULT 0,
  Permission INT NOT NULL DEFAULT 10,
  RealName VARCHAR(255) NOT NULL DEFAULT '',
  Email VARCHAR(255) NOT NULL DEFAULT '',
  Salt VARCHAR(64) NOT NULL DEFAULT '',
  Password VARCHAR(128) NOT NULL DEFAULT '',
  Status VARCHAR(20) NOT NULL DEFAULT 'active',
  MustChangePassword TINYINT NOT NULL DEFAULT 0,
  Deleted TINYINT NOT NULL DEFAULT 0,
  ClientCertRequired TINYINT NOT NULL DEFAULT 0,
  AllowedIPs VARCHAR(255) NOT NULL DEFAULT '',
  SSHCertRequired TINYINT NOT NULL DEFAULT 0,
  SSHCertPlusPW TINYINT NOT NULL DEFAULT 0,
  FTPCertRequired TINYINT NOT NULL DEFAULT 0,
  FTPCertPlusPW TINYINT NOT NULL DEFAULT 0,
  AllowedInterfaces INT NOT NULL DEFAULT 30,
  Notes VARCHAR(1024) NOT NULL DEFAULT '',
  HomeFolderPath VARCHAR(1024) NOT NULL DEFAULT '',
  MsgEmailFormat INT NOT NULL DEFAULT 0,
  MsgReceivesNotification TINYINT NOT NULL DEFAULT 1,
  MsgDefaultExpiration INT NOT NULL DEFAULT 0,
  MsgDefaultDownloadLimit INT NOT NULL DEFAULT 0
);

-- The user sessions: one row per signed-on ASP.NET session (a guest's with its access code).
CREATE TABLE usersessions (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  SessionID VARCHAR(100) NOT NULL,
  Username VARCHAR(255) NOT NULL DEFAULT '',
  InstID INT NOT NULL DEFAULT 0,
  AccessCode VARCHAR(255) NOT NULL DEFAULT '',
  IPAddress VARCHAR(64) NOT NULL DEFAULT '',
  Created DATETIME NOT NULL,
  LastActivity DATETIME NOT NULL,
  KEY (SessionID)
);

-- The audit log.
CREATE TABLE log (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  LogTime DATETIME NOT NULL,
  Action VARCHAR(100) NOT NULL DEFAULT '',
  InstID INT NOT NULL DEFAULT 0,
  Username VARCHAR(255) NOT NULL DEFAULT '',
  FolderID VARCHAR(64) NOT NULL DEFAULT '',
  FolderPath VARCHAR(1024) NOT NULL DEFAULT '',
  FileID VARCHAR(64) NOT NULL DEFAULT '',
  FileName VARCHAR(1024) NOT NULL DEFAULT '',
  IPAddress VARCHAR(64) NOT NULL DEFAULT '',
  Error INT NOT NULL DEFAULT 0,
  Interface VARCHAR(255) NOT NULL DEFAULT '',
  Message TEXT,
  XferSize DOUBLE NOT NULL DEFAULT 0,
  Details TEXT
);

-- Client certificates: CertType 1 a user's certificate (DataType 1 its hash, 2 its CN), CertType 2
-- an organisation's trusted issuer (DataType 2 its CN).
CREATE TABLE certinfo (
  ID VARCHAR(64) NOT NULL PRIMARY KEY,
  Username VARCHAR(255) NOT NULL DEFAULT '',
  InstID INT NOT NULL DEFAULT 0,
  CertType VARCHAR(10) NOT NULL DEFAULT '',
  DataType VARCHAR(10) NOT NULL DEFAULT '',
  Timestamp DATETIME NULL,
  CertData VARCHAR(1024) NOT NULL DEFAULT ''
);

CREATE TABLE schemes (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  Stylesheet VARCHAR(255) NOT NULL DEFAULT ''
);

-- User groups of an organisation and their members (IsAdmin: the member manages the group).
CREATE TABLE usergroups (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  InstID INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  Description VARCHAR(1024) NOT NULL DEFAULT ''
);

CREATE TABLE groupmembers (
  GroupID INT NOT NULL,
  Username VARCHAR(255) NOT NULL,
  IsAdmin TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (GroupID, Username)
);

-- Address books: the entries (a user's Username or a group's Name) of a user's or a group's book.
CREATE TABLE addressbook (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  OwnerType VARCHAR(10) NOT NULL DEFAULT 'user',
  Owner VARCHAR(255) NOT NULL DEFAULT '',
  EntryType VARCHAR(10) NOT NULL DEFAULT 'user',
  Entry VARCHAR(255) NOT NULL DEFAULT '',
  Hidden TINYINT NOT NULL DEFAULT 0,
  KEY (Owner)
);

-- Host permits: Rule 0 deny, 1 allow, 2 allow and add folders; tried by ascending Priority.
-- PermitID 1 = web posts; Host is an address, a pattern with * and ?, address/bits or a host name.
CREATE TABLE hostpermits (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  InstID INT NOT NULL DEFAULT 0,
  PermitID INT NOT NULL DEFAULT 0,
  Host VARCHAR(255) NOT NULL DEFAULT '',
  Rule INT NOT NULL DEFAULT 0,
  Priority INT NOT NULL DEFAULT 0,
  Comment VARCHAR(255) NOT NULL DEFAULT ''
);

-- Users' requests for a new password, and the codes that let a user set one (passwordchange).
CREATE TABLE passchangerequests (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  InstID INT NOT NULL DEFAULT 0,
  Username VARCHAR(255) NOT NULL DEFAULT '',
  Note VARCHAR(1024) NOT NULL DEFAULT '',
  Timestamp DATETIME NULL
);

CREATE TABLE passchangeconfirmations (
  Code VARCHAR(64) NOT NULL PRIMARY KEY,
  Username VARCHAR(255) NOT NULL DEFAULT '',
  InstID INT NOT NULL DEFAULT 0,
  Expires DATETIME NULL
);

-- Folders (user folders get IDs from 100000 up; lower IDs are the system's), the files stored in
-- them (the content is kept encrypted under the data folder, files/<InstID>/<FolderID>/<ID>, its
-- thumbnail beside it as <ID>t), the rights on folders (Permission: bit 20 read, 21 write,
-- 22 list, 23 delete, 25 admin) and the files not yet seen by a user (newfiletokens).
-- FolderType 19 = web-post folder, 119 = an organisation's root of them, 28 = AS2 partner folder,
-- 128 = an organisation's root of those. Response* = a web-post folder's reply: ResponseType 0 or
-- ResponseTime '0' redirect at once to ResponsePath, else the reply page shows ResponseText.
CREATE TABLE folders (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  InstID INT NOT NULL DEFAULT 0,
  ParentID INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  FolderPath VARCHAR(1024) NOT NULL DEFAULT '',
  FolderType INT NOT NULL DEFAULT 0,
  Owner VARCHAR(255) NOT NULL DEFAULT '',
  LinkID INT NOT NULL DEFAULT 0,
  SystemType INT NOT NULL DEFAULT 0,
  ResponsePath VARCHAR(1024) NOT NULL DEFAULT '',
  ResponseTime VARCHAR(10) NOT NULL DEFAULT '10',
  ResponseType INT NOT NULL DEFAULT 1,
  ResponseSubject TEXT,
  ResponseText TEXT
) AUTO_INCREMENT=100000;

-- A folder's named settings (FolderChangeSetting / FolderGetSetting, the maintenance and
-- notification settings).
CREATE TABLE foldersettings (
  FolderID INT NOT NULL,
  Name VARCHAR(255) NOT NULL,
  Value TEXT,
  PRIMARY KEY (FolderID, Name)
);

CREATE TABLE files (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  InstID INT NOT NULL DEFAULT 0,
  FolderID INT NOT NULL DEFAULT 0,
  OriginalFilename VARCHAR(255) NOT NULL DEFAULT '',
  FileSize BIGINT NOT NULL DEFAULT 0,
  Comment TEXT,
  UploadUsername VARCHAR(255) NOT NULL DEFAULT '',
  UploadAgentBrand VARCHAR(255) NOT NULL DEFAULT '',
  UploadAgentVersion VARCHAR(255) NOT NULL DEFAULT '',
  UploadIP VARCHAR(64) NOT NULL DEFAULT '',
  UploadStamp DATETIME NULL,
  UploadComplete TINYINT NOT NULL DEFAULT 0,
  Thumbnail TINYINT NOT NULL DEFAULT 0,
  MiscBitField INT NOT NULL DEFAULT 0,
  Deleted TINYINT NOT NULL DEFAULT 0,
  KEY (FolderID)
);

CREATE TABLE folderperms (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  FolderID INT NOT NULL,
  Username VARCHAR(255) NOT NULL DEFAULT '',
  GroupID INT NOT NULL DEFAULT 0,
  Permission INT NOT NULL DEFAULT 0,
  KEY (FolderID)
);

CREATE TABLE newfiletokens (
  FileID INT NOT NULL,
  Username VARCHAR(255) NOT NULL,
  PRIMARY KEY (FileID, Username)
);

-- Notices of new web posts, recorded for the mailer.
CREATE TABLE notices (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  FolderID INT NOT NULL DEFAULT 0,
  FileID INT NOT NULL DEFAULT 0,
  Recipient VARCHAR(255) NOT NULL DEFAULT '',
  Subject TEXT,
  Body TEXT,
  Created TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- The default organisation.
INSERT INTO institutions (ID, Name, DefaultInst) VALUES (1, 'Default Organization', 1);
INSERT INTO schemes (ID, Name, Stylesheet) VALUES (1, 'Standard', 'standard.css');
INSERT INTO folders (InstID, Name, FolderType, FolderPath) VALUES (1, 'WebPosts', 119, '/WebPosts');

-- Packages (secure messages): one row per package; recipients, attachments and guest access codes
-- hang on its ID. Sender is the sending user's Username ('' for a guest, whose address is in
-- SenderEmail).
CREATE TABLE packages (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  InstID INT NOT NULL DEFAULT 0,
  Sender VARCHAR(255) NOT NULL DEFAULT '',
  SenderName VARCHAR(255) NOT NULL DEFAULT '',
  SenderEmail VARCHAR(255) NOT NULL DEFAULT '',
  Subject VARCHAR(255) NOT NULL DEFAULT '',
  Body MEDIUMTEXT,
  NoReplyAll TINYINT NOT NULL DEFAULT 0,
  Created DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Cc VARCHAR(1024) NOT NULL DEFAULT '',
  Bcc VARCHAR(1024) NOT NULL DEFAULT '',
  CustomFields VARCHAR(1024) NOT NULL DEFAULT '',
  Expiration INT NOT NULL DEFAULT 0,
  DownloadLimit INT NOT NULL DEFAULT 0,
  EmbargoUntil VARCHAR(40) NOT NULL DEFAULT '',
  IsPrivate TINYINT NOT NULL DEFAULT 0,
  DeleteFromSent TINYINT NOT NULL DEFAULT 0,
  IsDraft TINYINT NOT NULL DEFAULT 0,
  Recalled TINYINT NOT NULL DEFAULT 0,
  RequestReceipt TINYINT NOT NULL DEFAULT 0,
  NotifyOnExpire TINYINT NOT NULL DEFAULT 0
);

-- Username is '' for a recipient outside the organisation's users (a guest).
CREATE TABLE recipients (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PkgID INT NOT NULL,
  Username VARCHAR(255) NOT NULL DEFAULT '',
  Name VARCHAR(255) NOT NULL DEFAULT '',
  Email VARCHAR(255) NOT NULL DEFAULT '',
  Viewed TINYINT NOT NULL DEFAULT 0,
  Field VARCHAR(10) NOT NULL DEFAULT 'to',
  KEY (PkgID)
);

-- A user's copy of a package in one of his mailboxes (folders of FolderType 50, owned by him).
CREATE TABLE mailboxitems (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PkgID INT NOT NULL,
  FolderID INT NOT NULL,
  Username VARCHAR(255) NOT NULL,
  IsNew TINYINT NOT NULL DEFAULT 1,
  KEY (Username, FolderID)
);

-- The notifications of new packages, recorded instead of mailed.
CREATE TABLE notifications (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PkgID INT NOT NULL,
  Email VARCHAR(255) NOT NULL DEFAULT '',
  Subject VARCHAR(255) NOT NULL DEFAULT '',
  Body TEXT,
  Created DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- Files attached to a package; PkgID is 0 while the package is still being composed under the
-- temporary package ID TempPkgID. The content is the file attachments/<ID> under the data folder.
CREATE TABLE attachments (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PkgID INT NOT NULL DEFAULT 0,
  TempPkgID VARCHAR(40) NOT NULL DEFAULT '',
  OriginalFilename VARCHAR(255) NOT NULL DEFAULT '',
  FileSize BIGINT NOT NULL DEFAULT 0,
  KEY (PkgID)
);

-- A guest's access to a package: the access code in the link, the validation code derived from
-- it and the guest's password (MsgMakeGuestFileValidationCode). A self-provisioned code lets a
-- guest send one package to SelfProvisionedRecips and nothing else.
CREATE TABLE guestfileaccess (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  AccessCode VARCHAR(64) NOT NULL UNIQUE,
  ValidationCode VARCHAR(128) NOT NULL DEFAULT '',
  InstID INT NOT NULL DEFAULT 0,
  PkgID INT NOT NULL DEFAULT 0,
  EmailAddr VARCHAR(255) NOT NULL DEFAULT '',
  SelfProvisioned TINYINT NOT NULL DEFAULT 0,
  SelfProvisionedRecips VARCHAR(1024) NOT NULL DEFAULT '',
  Viewed TINYINT NOT NULL DEFAULT 0,
  Created DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- Authentication sources of an organisation (LDAP, RADIUS).
CREATE TABLE authsources (
  ID VARCHAR(64) NOT NULL PRIMARY KEY,
  InstID INT NOT NULL DEFAULT 0,
  SourceType INT NOT NULL DEFAULT 0,
  Priority INT NOT NULL DEFAULT 0,
  Enabled TINYINT NOT NULL DEFAULT 1,
  LDAPServerType INT NOT NULL DEFAULT 0,
  LDAPAuthType INT NOT NULL DEFAULT 0,
  PrimaryServer VARCHAR(255) NOT NULL DEFAULT '',
  PrimaryAdminLogin VARCHAR(255) NOT NULL DEFAULT '',
  PrimaryAdminPassword VARCHAR(255) NOT NULL DEFAULT '',
  BackupServer VARCHAR(255) NOT NULL DEFAULT '',
  BackupAdminLogin VARCHAR(255) NOT NULL DEFAULT '',
  BackupAdminPassword VARCHAR(255) NOT NULL DEFAULT '',
  LDAPUserObjClass VARCHAR(255) NOT NULL DEFAULT '',
  LDAPUsernameField VARCHAR(255) NOT NULL DEFAULT '',
  LDAPClientCertField VARCHAR(255) NOT NULL DEFAULT '',
  LDAPClientCertMatching_CertValue INT NOT NULL DEFAULT 0,
  LDAPClientCertMatching_LDAPField VARCHAR(255) NOT NULL DEFAULT '',
  SSOClientCertSubjectMustMatchLDAPCert TINYINT NOT NULL DEFAULT 0,
  PrimarySecret VARCHAR(255) NOT NULL DEFAULT '',
  BackupSecret VARCHAR(255) NOT NULL DEFAULT ''
);

-- An organisation's reports over the audit log (reportEngine stand-in): output format csv, xml,
-- html or xhtml, the actions listed ('' = all) and the days back (0 = all).
CREATE TABLE reports (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  InstID INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  Format VARCHAR(10) NOT NULL DEFAULT 'csv',
  Actions VARCHAR(1024) NOT NULL DEFAULT '',
  Days INT NOT NULL DEFAULT 0
);

-- An organisation's certificates by hash ID (base64, PKCS#12 where the key is kept): CertType 10
-- SAML service-provider signing, 11 service-provider encryption.
CREATE TABLE instcerts (
  HashID VARCHAR(64) NOT NULL PRIMARY KEY,
  InstID INT NOT NULL DEFAULT 0,
  CertType INT NOT NULL DEFAULT 0,
  CertData MEDIUMTEXT NOT NULL
);

-- SAML single sign-on of an organisation: our service provider (EntityType 0) and the identity
-- providers (EntityType 1), their endpoints and their certificates.
CREATE TABLE samlentities (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  InstID INT NOT NULL DEFAULT 0,
  EntityType TINYINT NOT NULL DEFAULT 1,
  EntityID VARCHAR(1024) NOT NULL DEFAULT '',
  Name VARCHAR(255) NOT NULL DEFAULT '',
  Enabled TINYINT NOT NULL DEFAULT 1
);

-- Service 1 single sign-on, 2 single logout; Binding 1 HTTP-POST, 2 HTTP-Redirect.
CREATE TABLE samlendpoints (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  EntityRowID INT NOT NULL,
  Service TINYINT NOT NULL DEFAULT 1,
  Binding TINYINT NOT NULL DEFAULT 1,
  URL VARCHAR(1024) NOT NULL DEFAULT '',
  Enabled TINYINT NOT NULL DEFAULT 1
);

-- CertUse 1 signing, 2 encryption; CertData base64 of the DER certificate, or of a PKCS#12 file
-- with an empty password when the private key is ours.
CREATE TABLE samlcerts (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  EntityRowID INT NOT NULL,
  CertUse TINYINT NOT NULL DEFAULT 1,
  CertData MEDIUMTEXT NOT NULL,
  Enabled TINYINT NOT NULL DEFAULT 1
);

-- Requests sent to identity providers that await an answer (RefType 1 sign-on, 2 logout).
CREATE TABLE samlmessagerefs (
  MessageID VARCHAR(128) NOT NULL,
  RefType TINYINT NOT NULL,
  Expires DATETIME NOT NULL,
  PRIMARY KEY (MessageID, RefType)
);

-- User sessions signed on through SAML: the identity provider, the subject's NameID and the
-- session index, for single logout.
CREATE TABLE samlsessions (
  SessionID VARCHAR(100) NOT NULL PRIMARY KEY,
  IdPID INT NOT NULL,
  NameID VARCHAR(1024) NOT NULL DEFAULT '',
  NameIDXml TEXT NOT NULL,
  SessionIndex VARCHAR(255) NOT NULL DEFAULT ''
);
