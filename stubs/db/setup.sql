-- Stand-in for the SQL Server the program expects (see stubs/SqlClient): the database and account
-- the settings name (server 127.0.0.1, database softphone, user softphone, password softphone)
-- and the accounting system's tables that the program only reads, left empty. The tables the
-- program writes are made by its own DatabaseLogger.EnsureSchema. Safe to run again.
CREATE DATABASE IF NOT EXISTS softphone CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci;
CREATE DATABASE IF NOT EXISTS almasaccounting CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci;

CREATE USER IF NOT EXISTS 'softphone'@'%' IDENTIFIED BY 'softphone';
CREATE USER IF NOT EXISTS 'softphone'@'localhost' IDENTIFIED BY 'softphone';
GRANT ALL PRIVILEGES ON softphone.* TO 'softphone'@'%', 'softphone'@'localhost';
GRANT ALL PRIVILEGES ON almasaccounting.* TO 'softphone'@'%', 'softphone'@'localhost';
FLUSH PRIVILEGES;

-- Licence codes: a customer code and its support level (the level names of frmlevelsupport's list).
CREATE TABLE IF NOT EXISTS softphone.tblcodenarmafzar (
    fldcodenarmafzar NVARCHAR(50) NOT NULL,
    fldTypeSupport NVARCHAR(50) NULL
);

-- Support renewals: a customer's expiry as a Jalali date packed yyyymmdd (14031229).
CREATE TABLE IF NOT EXISTS almasaccounting.tblTamdid (
    fldCodeMoshtari NVARCHAR(50) NOT NULL,
    fldDateEngheza INT NULL
);
