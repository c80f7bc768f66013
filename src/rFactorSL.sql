-- rFactorSL database schema (DatabaseVersion 2.004, APP_DB_VERSION in rFactorSLMain.vb).
-- Load it into the database named in rFactorSL.cfg: mysql rfactorsl < rFactorSL.sql

CREATE TABLE IF NOT EXISTS `sessioninfos` (
  `ID` INT NOT NULL PRIMARY KEY,
  `DatabaseVersion` VARCHAR(16) NOT NULL,
  `LoaderVersion` VARCHAR(32) NULL,
  `GameID` INT NULL,
  `GameVersion` VARCHAR(32) NULL,
  `PluginVersion` VARCHAR(32) NULL,
  `ServerStart` VARCHAR(32) NULL,
  `ServerState` INT NULL,
  `SessionStart` VARCHAR(32) NULL,
  `SessionID` INT NULL,
  `SessionState` INT NULL,
  `SessionTime` DOUBLE NULL,
  `SessionEnd` DOUBLE NULL,
  `CurLaps` INT NULL,
  `MaxLaps` INT NULL,
  `TrackName` VARCHAR(128) NULL,
  `TrackLength` DOUBLE NULL,
  `NumVehicles` INT NULL,
  `InGameStart` INT NULL,
  `YellowFlagState` INT NULL,
  `SectorFlags` VARCHAR(32) NULL,
  `InRealtime` INT NULL,
  `StartLight` INT NULL,
  `NumRedLights` INT NULL,
  `PlayerName` VARCHAR(64) NULL,
  `PlrFileName` VARCHAR(64) NULL,
  `DarkCloud` DOUBLE NULL,
  `Raining` DOUBLE NULL,
  `AmbientTemp` DOUBLE NULL,
  `TrackTemp` DOUBLE NULL,
  `Wind` VARCHAR(64) NULL,
  `OnPathWetness` DOUBLE NULL,
  `OffPathWetness` DOUBLE NULL,
  `TopS1` DOUBLE NULL,
  `TopS2` DOUBLE NULL,
  `TopLap` DOUBLE NULL,
  `ConnPrefix` VARCHAR(32) NULL,
  `ConnAddress` VARCHAR(128) NULL,
  `ConnPort` VARCHAR(8) NULL
);

INSERT IGNORE INTO `sessioninfos` (`ID`, `DatabaseVersion`) VALUES (1, '2.004');

CREATE TABLE IF NOT EXISTS `slots` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `SlotID` INT NOT NULL,
  `Place` INT NULL,
  `DriverName` VARCHAR(64) NOT NULL,
  `VehicleClass` VARCHAR(64) NULL,
  `Vehicle` VARCHAR(128) NULL,
  `Control` INT NULL,
  `Laps` INT NULL,
  `Sector` INT NULL,
  `LapStart` DOUBLE NULL,
  `LapDist` DOUBLE NULL,
  `CurS1` DOUBLE NULL,
  `CurS2` DOUBLE NULL,
  `LastS1` DOUBLE NULL,
  `LastS2` DOUBLE NULL,
  `LastS3` DOUBLE NULL,
  `LastLap` DOUBLE NULL,
  `BestS1` DOUBLE NULL,
  `BestS2` DOUBLE NULL,
  `BestS3` DOUBLE NULL,
  `BestLap` DOUBLE NULL,
  `GapTime` DOUBLE NULL,
  `GapLaps` INT NULL,
  `IntTime` DOUBLE NULL,
  `IntLaps` INT NULL,
  `InPits` INT NULL,
  `InBox` INT NULL,
  `Pitstops` INT NULL,
  `Penalties` INT NULL,
  `FinishStatus` INT NULL,
  `VehicleSpeed` DOUBLE NULL,
  `PosX` DOUBLE NULL,
  `PosY` DOUBLE NULL
);

CREATE TABLE IF NOT EXISTS `racelaps` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `SlotID` INT NOT NULL,
  `DriverName` VARCHAR(64) NOT NULL,
  `VehicleClass` VARCHAR(64) NULL,
  `Vehicle` VARCHAR(128) NULL,
  `LapNo` INT NOT NULL,
  `Sec1` DOUBLE NULL,
  `Sec2` DOUBLE NULL,
  `Sec3` DOUBLE NULL,
  `LapTime` DOUBLE NULL,
  `InPits` INT NULL,
  `LastUpdate` DATETIME NULL
);

CREATE TABLE IF NOT EXISTS `xlaps` LIKE `racelaps`;

CREATE TABLE IF NOT EXISTS `hotlaps` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `TrackName` VARCHAR(128) NOT NULL,
  `DriverName` VARCHAR(64) NOT NULL,
  `VehicleClass` VARCHAR(64) NOT NULL,
  `Vehicle` VARCHAR(128) NULL,
  `LapNo` INT NOT NULL DEFAULT 0,
  `TimedLaps` INT NOT NULL DEFAULT 0,
  `SessionID` INT NULL,
  `Sec1` DOUBLE NULL,
  `Sec2` DOUBLE NULL,
  `Sec3` DOUBLE NULL,
  `LapTime` DOUBLE NOT NULL,
  `LastUpdate` DATETIME NULL
);

CREATE TABLE IF NOT EXISTS `trackconfig` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `TrackName` VARCHAR(128) NOT NULL UNIQUE,
  `MapScale` DOUBLE NULL,
  `MapRotation` DOUBLE NULL,
  `MapMirrorX` INT NULL,
  `TrackPosXMin` DOUBLE NULL,
  `TrackPosXMax` DOUBLE NULL,
  `TrackPosYMin` DOUBLE NULL,
  `TrackPosYMax` DOUBLE NULL,
  `TrackPosXMinY` DOUBLE NULL,
  `TrackPosYMinX` DOUBLE NULL
);

CREATE TABLE IF NOT EXISTS `trackdata` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `TrackName` VARCHAR(128) NOT NULL,
  `LapDist` DOUBLE NULL,
  `Sector` INT NULL,
  `PosX` DOUBLE NULL,
  `PosY` DOUBLE NULL,
  `BranchID` INT NULL,
  KEY (`TrackName`)
);
