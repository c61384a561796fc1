-- Schema of the transfer database template (<G7Path>\modeldb\GImportExport.mdb), an SQLite file.
-- The partial exports copy it to Model\PartialDataTransfer and add the Gaccount_/Ginvoicing_ tables.
CREATE TABLE OwnerCompany (CompanyCode VARCHAR(10) NOT NULL, SeasonCode VARCHAR(10), G7Version VARCHAR(20));
