-- The fallback database of the GalaxyTrack service: the inventory observations.
CREATE DATABASE Sage100DataWarehouse
GO
USE Sage100DataWarehouse
GO

CREATE TABLE InventoryObservation (
    InventoryId VARCHAR(50) NULL,
    SerialNumber VARCHAR(50) NULL,
    ModelNumber VARCHAR(50) NULL,
    Quantity INT NULL,
    Location VARCHAR(50) NULL,
    ScanTimestamp DATETIME NULL
)
GO

CREATE PROCEDURE spLogInventoryObservation
    @InventoryId VARCHAR(50),
    @SerialNumber VARCHAR(50),
    @ModelNumber VARCHAR(50),
    @Quantity INT,
    @Location VARCHAR(50),
    @ScanTimestamp DATETIME
AS
BEGIN
    INSERT INTO InventoryObservation (InventoryId, SerialNumber, ModelNumber, Quantity, Location, ScanTimestamp)
    VALUES (@InventoryId, @SerialNumber, @ModelNumber, @Quantity, @Location, @ScanTimestamp);
END
GO
