-- The tables of the VelmeNexGlobal database that ProvinceBO and ZipCodesBO read, in SQL that both
-- SQL Server and SQLite run. pv_name is varchar(max) in the field lengths (-1); varchar(8000) is
-- the largest length that both accept.
CREATE TABLE Province (
    pv_pk int NOT NULL PRIMARY KEY,
    pv_ct_pk int NOT NULL,
    pv_name varchar(8000) NOT NULL,
    pv_code varchar(3) NOT NULL,
    pv_created datetime NOT NULL
);

-- zip_Type holds a ZipCodeTypes value: 0 Normal, 1 PostOffice, 2 LargeCorporation, 3 Military.
CREATE TABLE ZipCodes (
    zip_pk int NOT NULL PRIMARY KEY,
    zip_Code varchar(10) NOT NULL,
    zip_AreaCode varchar(3) NOT NULL,
    zip_City varchar(50) NOT NULL,
    zip_State varchar(2) NOT NULL,
    zip_FIPS varchar(10) NOT NULL,
    zip_Type int NOT NULL,
    zip_country_pk int NOT NULL,
    zip_Street nvarchar(70) NOT NULL
);
