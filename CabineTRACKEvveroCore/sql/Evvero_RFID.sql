-- Schema of the Evvero_RFID database: every table and procedure the core service uses.
-- Both connection strings (CabineTRACK and Evvero) point at this one database.
-- Procedure bodies are straight-line T-SQL, each statement ended by ';'.

CREATE TABLE dbo.StationMaster (
    StationId INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(50) NOT NULL,
    Description NVARCHAR(255) NOT NULL DEFAULT (''),
    CreationDate DATETIME NOT NULL DEFAULT (GETDATE()),
    ActivationKey NVARCHAR(255) NOT NULL DEFAULT (''),
    LicenseKey NVARCHAR(2000) NOT NULL DEFAULT (''),
    MachineId NVARCHAR(100) NOT NULL DEFAULT (''),
    AuthId INT NOT NULL DEFAULT (0),
    AuthToken NVARCHAR(50) NOT NULL DEFAULT (''),
    AuthTimestamp DATETIME NOT NULL DEFAULT (GETDATE()),
    LastLogon DATETIME NULL,
    Enabled BIT NOT NULL DEFAULT (1)
)
GO
CREATE TABLE dbo.EMWD (
    EMWD_ID NVARCHAR(20) NOT NULL PRIMARY KEY,
    EMWD_First_Name NVARCHAR(50) NULL,
    EMWD_Last_Name NVARCHAR(50) NULL,
    EMWD_Inactive BIT NOT NULL DEFAULT (0)
)
GO
CREATE TABLE dbo.PARNTVND (
    PARNTVND_ID SMALLINT NOT NULL PRIMARY KEY,
    PARNTVND_ItemText NVARCHAR(100) NULL,
    _Component BIT NOT NULL DEFAULT (0),
    Visible BIT NOT NULL DEFAULT (1)
)
GO
CREATE TABLE dbo.Layouts (
    RecId INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(50) NOT NULL
)
GO
-- Misc labels, one row a label.
CREATE TABLE dbo.Fields (
    RecId INT IDENTITY(1,1) PRIMARY KEY,
    LayoutId INT NULL,
    WorkOrder NVARCHAR(50) NOT NULL,
    PackageNumber INT NOT NULL DEFAULT (0),
    Quantity INT NOT NULL DEFAULT (0),
    ItemNumber INT NOT NULL DEFAULT (0),
    Identifier INT NOT NULL DEFAULT (0),
    PartsItemType SMALLINT NOT NULL DEFAULT (0),
    PartsID SMALLINT NOT NULL DEFAULT (0),
    RFIDEPC NVARCHAR(72) NULL,
    CreateTime DATETIME NOT NULL DEFAULT (GETDATE()),
    UserId NVARCHAR(50) NULL
)
GO
CREATE TABLE dbo.MiscLabelData (
    RecId INT IDENTITY(1,1) PRIMARY KEY,
    WorkOrder NVARCHAR(50) NOT NULL,
    ProductionNumber INT NOT NULL DEFAULT (0),
    PackageNumber INT NOT NULL DEFAULT (0),
    ItemName NVARCHAR(100) NULL,
    Qty INT NOT NULL DEFAULT (0),
    UOM NVARCHAR(10) NULL,
    CurrItemName NVARCHAR(100) NULL,
    WoodType NVARCHAR(50) NULL,
    Finish NVARCHAR(50) NULL,
    Sheen NVARCHAR(50) NULL,
    Spatter NVARCHAR(50) NULL,
    Distressing NVARCHAR(50) NULL,
    ScheduleNumber NVARCHAR(50) NULL,
    CompletedByDate DATETIME NULL,
    ItemType NVARCHAR(50) NULL,
    MNum INT NOT NULL DEFAULT (0)
)
GO
-- Child labels of an order's production number.
CREATE TABLE dbo.ChildLabel (
    RecId INT IDENTITY(1,1) PRIMARY KEY,
    PartLabelIdentifier NVARCHAR(50) NULL,
    OrderNumber NVARCHAR(50) NOT NULL,
    ChildNumber INT NOT NULL DEFAULT (0),
    Quantity INT NOT NULL DEFAULT (0),
    ItemNumber INT NOT NULL DEFAULT (0),
    Identifier INT NOT NULL DEFAULT (0),
    RFIDEPC NVARCHAR(72) NULL,
    CreateTime DATETIME NOT NULL DEFAULT (GETDATE()),
    PlantItemName NVARCHAR(255) NULL,
    ProductionNumber INT NOT NULL DEFAULT (0),
    OrderQuantity INT NOT NULL DEFAULT (0),
    UnitOfMeasure NVARCHAR(255) NULL
)
GO
-- Build data of the items that child labels are made for.
CREATE TABLE dbo.USUSN_Item (
    USUSN_ItemNo NVARCHAR(50) NOT NULL PRIMARY KEY,
    USUSN_CustomerPONumber NVARCHAR(50) NULL,
    USUSN_UserDefined1 INT NULL,
    ITMD_ShortDesc NVARCHAR(255) NULL,
    USUSN_QtyToBuild INT NULL,
    USUSN_QtyOrdered INT NULL,
    UNOM_UOfM NVARCHAR(10) NULL
)
GO
CREATE TABLE dbo.Observations (
    ObservationId INT IDENTITY(1,1) PRIMARY KEY,
    ObservationTime DATETIME NOT NULL,
    Identifier INT NULL,
    RFIDEPC NVARCHAR(72) NULL,
    UserId NVARCHAR(50) NULL,
    OurUser NVARCHAR(50) NULL,
    SerializedTID NVARCHAR(64) NULL,
    Code1 BIT NULL
)
GO
CREATE TABLE dbo.Locations (
    LocationId INT NOT NULL PRIMARY KEY,
    Name NVARCHAR(50) NULL,
    ComponentWidth FLOAT NULL,
    ComponentHeight FLOAT NULL,
    Records NVARCHAR(255) NULL,
    LocationTimestamp DATETIME NULL,
    Quantity INT NULL,
    Description NVARCHAR(255) NULL
)
GO
CREATE TABLE dbo.Trailers (
    RecordId INT IDENTITY(1,1) PRIMARY KEY,
    Trailer NVARCHAR(25) NOT NULL,
    ShipDate DATETIME NULL,
    Status NVARCHAR(25) NULL,
    CreateDate DATETIME NOT NULL DEFAULT (GETDATE()),
    Opened BIT NOT NULL DEFAULT (0),
    OpenBy NVARCHAR(50) NULL,
    OpenByBase NVARCHAR(50) NULL,
    Closed BIT NOT NULL DEFAULT (0),
    ClosedBy NVARCHAR(50) NULL,
    ClosedDate DATETIME NULL,
    LastRefresh DATETIME NULL
)
GO
CREATE TABLE dbo.TrailerDetail (
    DetailId INT IDENTITY(1,1) PRIMARY KEY,
    RecordId BIGINT NOT NULL,
    Load_Id BIGINT NOT NULL DEFAULT (0),
    Trailer_Id BIGINT NOT NULL DEFAULT (0),
    Identifier INT NOT NULL DEFAULT (0),
    OrderNumber NVARCHAR(50) NULL,
    PlantItemName NVARCHAR(512) NULL,
    ProductionNumber INT NOT NULL DEFAULT (0),
    ItemNumber INT NOT NULL DEFAULT (0),
    Quantity INT NOT NULL DEFAULT (0),
    UnitOfMeasure NVARCHAR(64) NULL,
    ScheduleNumber NVARCHAR(128) NULL,
    RFIDEPC NVARCHAR(72) NULL,
    RFIDUID BIGINT NULL,
    RFIDTID NVARCHAR(64) NULL,
    WeightBase FLOAT NULL,
    DateIssued DATETIME NULL,
    Loaded BIT NOT NULL DEFAULT (0),
    Unloaded BIT NOT NULL DEFAULT (0),
    Exception BIT NOT NULL DEFAULT (0),
    ManualOverride BIT NOT NULL DEFAULT (0),
    BackOrdered BIT NOT NULL DEFAULT (0),
    BackOrderReason NVARCHAR(512) NULL,
    UserId NVARCHAR(128) NULL,
    UserId2 NVARCHAR(128) NULL
)
GO
CREATE TABLE dbo.ComponentReceiving (
    ComponentReceivingId INT IDENTITY(1,1) PRIMARY KEY,
    Identifier NVARCHAR(50) NOT NULL,
    PackingSlipNumber NVARCHAR(50) NULL,
    ArrivedDate DATETIME NULL,
    PreferredBinIdentifier NVARCHAR(50) NULL,
    PurchaseOrderNumber NVARCHAR(50) NULL,
    InvoiceNumber NVARCHAR(50) NULL,
    ArrivalCodeIdentifier NVARCHAR(50) NULL
)
GO
CREATE SCHEMA cabinetrack
GO

-- Stations
CREATE PROCEDURE dbo.usp_StationMaster_Sel
AS
BEGIN
    SELECT StationId, Name, Description, CreationDate, ActivationKey, MachineId, AuthToken, AuthTimestamp, LicenseKey FROM StationMaster ORDER BY Name;
END
GO
CREATE PROCEDURE dbo.usp_StationMaster_Add @Name NVARCHAR(50), @Description NVARCHAR(255), @LastLogon DATETIME,
    @ActivationKey NVARCHAR(255), @CreationDate DATETIME, @LicenseKey NVARCHAR(2000)
AS
BEGIN
    INSERT INTO StationMaster (Name, Description, LastLogon, ActivationKey, CreationDate, LicenseKey)
        VALUES (@Name, ISNULL(@Description, ''), @LastLogon, ISNULL(@ActivationKey, ''), @CreationDate, ISNULL(@LicenseKey, ''));
END
GO
CREATE PROCEDURE dbo.usp_StationMaster_Updt @Name NVARCHAR(50), @Description NVARCHAR(255), @ActivationKey NVARCHAR(255),
    @CreationDate DATETIME, @LicenseKey NVARCHAR(2000)
AS
BEGIN
    UPDATE StationMaster SET Description = ISNULL(@Description, ''), ActivationKey = ISNULL(@ActivationKey, ''),
        CreationDate = @CreationDate, LicenseKey = ISNULL(@LicenseKey, '') WHERE Name = @Name;
END
GO
CREATE PROCEDURE dbo.usp_StationMaster_Del @Name NVARCHAR(50)
AS
BEGIN
    DELETE FROM StationMaster WHERE Name = @Name;
END
GO
CREATE PROCEDURE dbo.UpdateLineServer_by_AuthID_AuthToken @AuthId INT, @AuthToken NVARCHAR(50), @AuthTimestamp DATETIME, @StationName NVARCHAR(50)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE StationMaster SET AuthId = @AuthId, AuthToken = @AuthToken, AuthTimestamp = @AuthTimestamp WHERE Name = @StationName;
    SELECT @@ROWCOUNT;
END
GO

-- Labels
CREATE PROCEDURE dbo.spSelectLabelByLayoutWosPkgQtyItemIdentifier @workOrder NVARCHAR(50), @packageNumber INT, @quantity INT,
    @itemNumber SMALLINT, @identifier INT
AS
BEGIN
    SELECT RecId, WorkOrder, PackageNumber, Quantity, ItemNumber, Identifier, PartsItemType, PartsID, RFIDEPC, CreateTime FROM Fields
        WHERE WorkOrder = @workOrder AND PackageNumber = @packageNumber AND Quantity = @quantity AND ItemNumber = @itemNumber AND Identifier = @identifier;
END
GO
CREATE PROCEDURE dbo.usp_GetMiscLabelCount @ItemCode NVARCHAR(50), @MiscLabelBarcode NVARCHAR(50)
AS
BEGIN
    SELECT COUNT(*) FROM Fields WHERE WorkOrder = @ItemCode AND PackageNumber = @MiscLabelBarcode;
END
GO
CREATE PROCEDURE dbo.GetMiscLabelData_by_ItemCode @ItemCode NVARCHAR(50)
AS
BEGIN
    SELECT RecId, ProductionNumber, PackageNumber, ItemName, Qty, UOM, CurrItemName, WoodType, Finish, Sheen, Spatter, Distressing,
        ScheduleNumber, CompletedByDate, WorkOrder, ItemType, MNum FROM MiscLabelData WHERE WorkOrder = @ItemCode ORDER BY RecId;
    RETURN 0;
END
GO
CREATE PROCEDURE dbo.usp_GetMiscLabelData @WorkOrder NVARCHAR(50), @ProductionNumber INT, @MNum INT, @StationMasterId INT OUTPUT
AS
BEGIN
    SELECT RecId, ProductionNumber, PackageNumber, ItemName, Qty, UOM, CurrItemName, WoodType, Finish, Sheen, Spatter, Distressing,
        ScheduleNumber, CompletedByDate, WorkOrder, ItemType, MNum FROM MiscLabelData
        WHERE WorkOrder = @WorkOrder AND ProductionNumber = @ProductionNumber AND MNum = @MNum ORDER BY RecId;
    SET @StationMasterId = ISNULL((SELECT MAX(RecId) FROM MiscLabelData WHERE WorkOrder = @WorkOrder AND ProductionNumber = @ProductionNumber AND MNum = @MNum), 0);
END
GO
CREATE PROCEDURE dbo.GetChildLabelCounter @Identifier NVARCHAR(50), @ComponentReceivingTableId INT, @Counter INT OUTPUT
AS
BEGIN
    SELECT ISNULL(MAX(Identifier), 0) AS Identifier, ISNULL(MAX(ItemNumber), 0) AS ItemNumber FROM ChildLabel
        WHERE OrderNumber = @Identifier AND ProductionNumber = @ComponentReceivingTableId;
    SET @Counter = (SELECT COUNT(*) FROM ChildLabel WHERE OrderNumber = @Identifier AND ProductionNumber = @ComponentReceivingTableId);
END
GO
CREATE PROCEDURE dbo.GP_USP_IVMDGetBuildLabelData @USUSN_ItemNo NVARCHAR(50), @OrderQuantity INT
AS
BEGIN
    SELECT USUSN_CustomerPONumber, USUSN_ItemNo, USUSN_UserDefined1, ITMD_ShortDesc, USUSN_QtyToBuild, USUSN_QtyOrdered, UNOM_UOfM
        FROM USUSN_Item WHERE USUSN_ItemNo = @USUSN_ItemNo;
    RETURN 0;
END
GO

-- Observations
CREATE PROCEDURE cabinetrack.MakeTrackingCategory1 @UserID NVARCHAR(50), @OurUser NVARCHAR(50)
AS
BEGIN
    SELECT TOP 1 Code1 FROM Observations WHERE UserId = @UserID AND OurUser = @OurUser ORDER BY ObservationId DESC;
END
GO
CREATE PROCEDURE cabinetrack.MakeTrackingCategory2 @Time DATETIME, @UserID NVARCHAR(50), @OurUser NVARCHAR(50), @TID NVARCHAR(64), @Code1 BIT
AS
BEGIN
    INSERT INTO Observations (ObservationTime, UserId, OurUser, SerializedTID, Code1) VALUES (@Time, @UserID, @OurUser, @TID, @Code1);
END
GO

-- Trailers and receiving
CREATE PROCEDURE dbo.trailerLoadDetailList @TrailerId BIGINT, @ShipDate DATETIME, @LoadId BIGINT OUTPUT
AS
BEGIN
    SELECT RecordId AS TrailerLoadId, Identifier AS TrailerLoadIdentifier, Trailer_Id AS TrailerId, OrderNumber, PlantItemName,
        ProductionNumber, ItemNumber, Quantity, UnitOfMeasure, ScheduleNumber FROM TrailerDetail WHERE Trailer_Id = @TrailerId;
    SET @LoadId = ISNULL((SELECT MAX(Load_Id) FROM TrailerDetail WHERE Trailer_Id = @TrailerId), 0);
END
GO
CREATE PROCEDURE dbo.[Mobile.Start_LoadData_Order_GetBySearch] @TrailerNumber NVARCHAR(25), @ShipDate DATETIME
AS
BEGIN
    SELECT t.RecordId AS Load_Header_Id, t.Trailer AS TrailerNumber, t.ShipDate, t.Status AS LoadStatus, t.CreateDate AS Load_Header_CreatedDate,
        t.Opened, t.OpenBy, t.OpenByBase, t.Closed, t.ClosedBy, t.ClosedDate, t.LastRefresh, CAST(d.Load_Id AS INT) AS LoadHeader_Id,
        CAST(d.Trailer_Id AS INT) AS TrailerId, d.Identifier AS Serial, d.OrderNumber AS OrderID, d.PlantItemName AS PlantItem, d.ProductionNumber,
        d.ItemNumber, d.Quantity, d.UnitOfMeasure AS UOM, d.ScheduleNumber AS Schedule, d.RFIDEPC, d.RFIDUID, d.RFIDTID, d.Loaded, d.Unloaded,
        d.Exception, d.ManualOverride, d.BackOrdered, d.BackOrderReason, d.UserId, d.UserId2
        FROM Trailers t INNER JOIN TrailerDetail d ON d.RecordId = t.RecordId WHERE t.Trailer = @TrailerNumber AND t.ShipDate = @ShipDate;
END
GO
CREATE PROCEDURE dbo.ReceiveComponents @identifier NVARCHAR(50), @ComponentReceivingItemId INT OUTPUT
AS
BEGIN
    SELECT PreferredBinIdentifier FROM ComponentReceiving WHERE Identifier = @identifier;
    SET @ComponentReceivingItemId = ISNULL((SELECT MAX(ComponentReceivingId) FROM ComponentReceiving WHERE Identifier = @identifier), 0);
END
GO
