-- Schema of the GData stand-in's database (an SQLite file behind the GData DSN).
CREATE TABLE CashDesk (CompanyCode VARCHAR(10) NOT NULL, Code VARCHAR(10) NOT NULL, Label VARCHAR(50), NetworkPath VARCHAR(255), UseFtp BOOLEAN NOT NULL DEFAULT 0, Central BOOLEAN NOT NULL DEFAULT 0, PRIMARY KEY (CompanyCode, Code));
CREATE TABLE Transmission (CompanyCode VARCHAR(10) NOT NULL, Code VARCHAR(10) NOT NULL, TFunction INTEGER NOT NULL, Master_CompanyCode VARCHAR(10), Master_Code VARCHAR(10));
CREATE TABLE Company (Code VARCHAR(10) NOT NULL PRIMARY KEY, FtpEnabled BOOLEAN NOT NULL DEFAULT 0, FtpHost VARCHAR(255), FtpUser VARCHAR(50), FtpPassword VARCHAR(50));
CREATE TABLE DataInfo (LastUpdateDate DATETIME);
