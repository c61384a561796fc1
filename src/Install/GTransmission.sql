-- Schema of the transmission database (LOCALDB\GTransmission.mdb), an SQLite file.
CREATE TABLE TransmissionState (CashDeskCode VARCHAR(10) NOT NULL, TFunction INTEGER NOT NULL, TransmissionDate DATETIME);
CREATE TABLE PartialTransDate (CompanyCode VARCHAR(10) NOT NULL, TFunction INTEGER NOT NULL, TransmissionDate DATETIME, PRIMARY KEY (CompanyCode, TFunction));
CREATE TABLE SCTransmissionState (CompanyCode VARCHAR(10) NOT NULL, NameConfig VARCHAR(50) NOT NULL, TypeConfig INTEGER, CashDeskCode VARCHAR(10), TransmissionDate DATETIME, PRIMARY KEY (CompanyCode, NameConfig));
CREATE TABLE AccountState (CompanyCode VARCHAR(10) NOT NULL, InternalRef VARCHAR(50) NOT NULL, UserCode VARCHAR(10), CashDeskModelCode VARCHAR(10), CashDeskCode VARCHAR(10), PositionNumber INTEGER, AccountingDate DATETIME, TCashDeskCode VARCHAR(10), TransmissionDate DATETIME, Rub BOOLEAN NOT NULL DEFAULT 0, PRIMARY KEY (CompanyCode, InternalRef));
CREATE TABLE TransmissionConfig (CompanyCode VARCHAR(10) NOT NULL, CashDeskCode VARCHAR(10) NOT NULL, NetworkPath VARCHAR(255), UserModem VARCHAR(50), Password VARCHAR(50), Current INTEGER, UseFtp BOOLEAN NOT NULL DEFAULT 0, PRIMARY KEY (CompanyCode, CashDeskCode));
