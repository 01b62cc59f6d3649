-- ZelosDb: the tables MATERIALROTATION reads and writes, in their plainest MySQL/MariaDB form.
--
-- Table names are the connection's Prefix, the prefix separator of the code's string table
-- (empty here, where that table is a stand-in) and the S_TableName member _Table_InitName fills:
-- _Table.ContractScheduler -> zeContractScheduler. This file is written for Prefix "ze", the
-- Prefix of the example configurations in ../examples; for another Prefix, replace the leading
-- "ze" of each table name. Names are case-sensitive on Linux servers.
-- Columns carry the names of the structure fields the code loads them into (S_ContractScheduler,
-- S_ContractSchedulerDetail, S_Materials, S_MaterialValid, S_ContractTime) and of the columns its
-- SQL names (IDTimes, Times.Time). The program never creates or alters tables.
--
-- Load it into an empty schema:
--   mariadb -h127.0.0.1 -uzelostest -pzelostest -e "CREATE DATABASE zelos_example"
--   mariadb -h127.0.0.1 -uzelostest -pzelostest zelos_example < 007_ZelosDb/src/schema/zelos.sql

-- One row per scheduler. MatRotation: the rotation rule; empty gives the default cycle by
-- material Position. IDContract: the contract RICALCOLAOMAGGI recalculates.
CREATE TABLE zeContractScheduler (
    ID INT NOT NULL PRIMARY KEY,
    IDContract INT NOT NULL DEFAULT 0,
    MatRotation VARCHAR(1024) NOT NULL DEFAULT ''
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE zeContractSchedulerDetail (
    ID INT NOT NULL PRIMARY KEY,
    IDScheduler INT NOT NULL,
    KEY (IDScheduler)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Position: 1-based place of the material in the rotation.
CREATE TABLE zeMaterials (
    ID INT NOT NULL PRIMARY KEY,
    IDScheduler INT NOT NULL,
    IDSchedulerDet INT NOT NULL DEFAULT 0,
    Position INT NOT NULL,
    KEY (IDScheduler)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Valid: 0 Exclude, 1 Include, 2 Replace (EnumMaterialValidMode), from DateFrom to DateTo
-- inclusive. Note: empty for every area, else area IDs the rule is limited to. The other
-- columns replace the material's own data under a Replace rule.
CREATE TABLE zeMaterialValid (
    ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDMaterial INT NOT NULL,
    Valid INT NOT NULL DEFAULT 0,
    DateFrom DATE NOT NULL,
    DateTo DATE NOT NULL,
    Note VARCHAR(255) NOT NULL DEFAULT '',
    IDExternal INT NOT NULL DEFAULT 0,
    Link VARCHAR(255) NOT NULL DEFAULT '',
    ExtCode VARCHAR(64) NOT NULL DEFAULT '',
    Description VARCHAR(255) NOT NULL DEFAULT '',
    Duration INT NOT NULL DEFAULT 0,
    KEY (IDMaterial)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Time: time of day in milliseconds; it orders the slots of a day.
CREATE TABLE zeTimes (
    ID INT NOT NULL PRIMARY KEY,
    Time INT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- One row per booked slot. MATERIALROTATION rewrites IDMaterial (an ID of zeMaterials).
CREATE TABLE zeContractTime (
    ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDSchedulerDet INT NOT NULL,
    IDTimes INT NOT NULL,
    IDArea INT NOT NULL,
    Date DATE NOT NULL,
    IDMaterial INT NOT NULL DEFAULT 0,
    KEY (IDSchedulerDet)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;
