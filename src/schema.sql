-- The Master and codes databases as ValvaTra uses them, and the users it logs in with.
CREATE DATABASE IF NOT EXISTS Master;
CREATE TABLE IF NOT EXISTS Master.facility (currentVersion VARCHAR(20) NOT NULL);
CREATE TABLE IF NOT EXISTS Master.programline (program VARCHAR(20) NOT NULL, crystalname VARCHAR(100));
CREATE USER IF NOT EXISTS 'rentazo'@'%' IDENTIFIED BY '<MASTER_DB_PASSWORD>';
GRANT ALL ON Master.* TO 'rentazo'@'%';

CREATE DATABASE IF NOT EXISTS codes;
CREATE TABLE IF NOT EXISTS codes.versions (versionNumber VARCHAR(20) PRIMARY KEY);
CREATE TABLE IF NOT EXISTS codes.versionStats (
    facilityName VARCHAR(100) NOT NULL,
    dateStarted DATE NOT NULL,
    timeStarted TIME NOT NULL,
    note TEXT,
    dateFinished DATE,
    timeFinished TIME,
    PRIMARY KEY (facilityName, dateStarted, timeStarted)
);
CREATE USER IF NOT EXISTS 'code'@'%' IDENTIFIED BY '<CODES_DB_PASSWORD>';
GRANT ALL ON codes.* TO 'code'@'%';
