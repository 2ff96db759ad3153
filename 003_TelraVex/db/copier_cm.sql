-- copier_cm: schema of the web MySQL database the program syncs with (created in the project's MariaDB 10.11).

CREATE DATABASE IF NOT EXISTS copier_cm; USE copier_cm;
ALTER DATABASE copier_cm CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;

-- Notes for the stand-in web services built over these tables:
--  * Flags that the code concatenates into T-SQL text or converts with CInt/Val (IsCancelled,
--    IsAlternate, IsCentral, State, Status, InternetPay.IsInternetPayment) are INT, because
--    MySql.Data returns TINYINT(1) as Boolean (True -> "True" in SQL text, CInt(True) = -1).
--    Flags read back only through IIf(x, 1, 0) or compared with SQL Server bit values
--    (DiscountNo, IsScan, EMail, IsDigital, IsPaidOnline) are TINYINT(1).
--  * The code escapes text for MySQL with \\ and \' and uses N'...' literals, so the server must
--    not run with NO_BACKSLASH_ESCAPES.

-- Web orders. Columns 0..39 are, in this order, what Procedure/getNewFromTblBlanks and
-- Procedure/getOrderFromTblBlanks return (read by position in StartImport); the
-- columns after them are the sync/status columns the direct SQL and the Blanks/* services use.
CREATE TABLE IF NOT EXISTS TblBlanks (
  ID                    INT           NOT NULL AUTO_INCREMENT,   -- 0; the local copy keeps this ID
  BranchId              INT           NOT NULL DEFAULT 0,        -- 1; TblBranches.ID
  Address               VARCHAR(255)  NOT NULL DEFAULT '',       -- 2
  Owner                 VARCHAR(255)  NOT NULL DEFAULT '',       -- 3
  Telephone             VARCHAR(50)   NOT NULL DEFAULT '',       -- 4
  Client                VARCHAR(255)  NOT NULL DEFAULT '',       -- 5
  Project               VARCHAR(255)  NOT NULL DEFAULT '',       -- 6
  Email                 VARCHAR(255)  NOT NULL DEFAULT '',       -- 7
  Payment               VARCHAR(255)  NOT NULL DEFAULT '',       -- 8
  PaymentAddr           VARCHAR(255)  NOT NULL DEFAULT '',       -- 9
  PaymentPhone          VARCHAR(50)   NOT NULL DEFAULT '',       -- 10
  FileInfo              TEXT          NOT NULL DEFAULT '',       -- 11; serialized list of the order's files
  DocInfo               TEXT          NOT NULL DEFAULT '',       -- 12
  RequestType           INT           NOT NULL DEFAULT 0,        -- 13
  PaperType             INT           NOT NULL DEFAULT 0,        -- 14
  PaperComment          TEXT          NOT NULL DEFAULT '',       -- 15
  Thickness             VARCHAR(50)   NULL DEFAULT NULL,         -- 16; NULL allowed
  ColourNumber          VARCHAR(50)   NULL DEFAULT NULL,         -- 17; NULL allowed
  PenInfo               TEXT          NOT NULL DEFAULT '',       -- 18
  SendTo                VARCHAR(255)  NOT NULL DEFAULT '',       -- 19
  Status                INT           NOT NULL DEFAULT 0,        -- 20; 1 = sent by the customer
  Sent                  DATETIME      NULL DEFAULT NULL,         -- 21; services send it as 'yyyyMMdd HH:mm:ss' ('00000000 00:00:00' when unset)
  IsCancelled           INT           NOT NULL DEFAULT 0,        -- 22; 0/1
  CancelReason          VARCHAR(500)  NULL DEFAULT '',           -- 23; read with IFNULL (CheckCanceled)
  ConfirmDate           DATETIME      NULL DEFAULT NULL,         -- 24; Blanks/udpadeConfirmDate; NULL = not confirmed
  DstDelCompany         VARCHAR(255)  NOT NULL DEFAULT '',       -- 25
  DstDelName            VARCHAR(255)  NOT NULL DEFAULT '',       -- 26
  DstDelPhone           VARCHAR(50)   NOT NULL DEFAULT '',       -- 27
  DstDelAddress         VARCHAR(255)  NOT NULL DEFAULT '',       -- 28
  DstDelCity            VARCHAR(100)  NOT NULL DEFAULT '',       -- 29
  DstDelComments        TEXT          NOT NULL DEFAULT '',       -- 30
  SrcDelCompany         VARCHAR(255)  NOT NULL DEFAULT '',       -- 31
  SrcDelName            VARCHAR(255)  NOT NULL DEFAULT '',       -- 32
  SrcDelPhone           VARCHAR(50)   NOT NULL DEFAULT '',       -- 33
  SrcDelWtg             VARCHAR(50)   NOT NULL DEFAULT '',       -- 34
  SrcDelAddress         VARCHAR(255)  NOT NULL DEFAULT '',       -- 35
  SrcDelCity            VARCHAR(100)  NOT NULL DEFAULT '',       -- 36
  SrcDelComments        TEXT          NOT NULL DEFAULT '',       -- 37
  AlternateID           VARCHAR(50)   NOT NULL DEFAULT '',       -- 38
  IsAlternate           INT           NOT NULL DEFAULT 0,        -- 39
  SynchronizationStatus INT           NOT NULL DEFAULT 0,        -- Blanks/udpadeSynchronizationStatus: 0 new, 1 imported, 2 files loaded, 3 codes changed (Blanks/getOrdersWithStatus)
  State                 INT           NOT NULL DEFAULT 0,        -- order state, both directions (CheckState)
  Codes                 TEXT          NULL DEFAULT NULL,         -- UpdateCodes; Blanks/getCodesLength
  CodesUpdateDate       DATETIME      NULL DEFAULT NULL,         -- set once by the center (NOW())
  CommentsRt            TEXT          NULL DEFAULT NULL,
  IsPaidOnline          TINYINT(1)    NOT NULL DEFAULT 0,        -- CheckIsPaidOnline
  Updated               DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,  -- last change on the web
  PRIMARY KEY (ID),
  KEY IX_TblBlanks_BranchId (BranchId),
  KEY IX_TblBlanks_Sent (Sent),
  KEY IX_TblBlanks_Updated (Updated),
  KEY IX_TblBlanks_SyncStatus (SynchronizationStatus)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Branches: CheckBranchTable (ID, Name), CheckIsBranch (IsCentral, COUNT), CheckState
-- (AlternateID); services Branches/isCentral {Branch} and Branches/count.
CREATE TABLE IF NOT EXISTS TblBranches (
  ID          INT           NOT NULL AUTO_INCREMENT,
  Name        VARCHAR(100)  NULL DEFAULT '',
  IsCentral   INT           NOT NULL DEFAULT 0,   -- 1 = the center
  AlternateID INT           NOT NULL DEFAULT 0,   -- branch whose orders this branch also serves
  PRIMARY KEY (ID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Scan files: ScanFiles/getList {Branch, FirstDownloadDate} -> ID, FileName, STATUS, ModifDate,
-- OrderNum; getListStatus0 -> FileName; getListModifDate {FirstDownloadDate} -> FileName;
-- replaceScanFiles {FileName, ModifDate, Status} (upsert by FileName); udpadeStatus
-- {Status, LastDownloadDate}. Status: 0 uploaded (to download), 2 downloaded, 6 old.
-- OrderNum is the order number the file is named after (TblBlanks.ID, for the Branch filter).
CREATE TABLE IF NOT EXISTS ScanFiles (
  ID        INT           NOT NULL AUTO_INCREMENT,
  FileName  VARCHAR(255)  NOT NULL,
  Status    INT           NOT NULL DEFAULT 0,
  ModifDate DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  OrderNum  INT           NULL DEFAULT NULL,
  PRIMARY KEY (ID),
  UNIQUE KEY UX_ScanFiles_FileName (FileName),
  KEY IX_ScanFiles_OrderNum (OrderNum),
  KEY IX_ScanFiles_ModifDate (ModifDate)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Web parameters: Param/getParamMySQL {Param_Name, Param_DefaultValue, Param_CreateIfNotFound,
-- Param_Comment} -> value; Param/setParamMySQL {Param_Name, Param_DefaultValue, Param_Comment}.
-- Names seen: LastSynchro[NNN], UpdateBase[NNN], UpdateMySQLBase, SynchroVersion..., Update<Table>,
-- LastRandomPriceList, RandomPriceListID, DeleteRedTableDay, RedTableKeepMonths, DeleteOldOrders...
CREATE TABLE IF NOT EXISTS Param (
  ParamID    INT            NOT NULL AUTO_INCREMENT,
  ParamName  VARCHAR(100)   NOT NULL,
  ParamValue VARCHAR(1000)  NOT NULL DEFAULT '',
  Comment    VARCHAR(255)   NOT NULL DEFAULT '',
  PRIMARY KEY (ParamID),
  UNIQUE KEY UX_Param_ParamName (ParamName)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Per-database, per-branch parameters (Set/GetGlobalParamWeb).
-- No unique key: SetGlobalParamWeb's INSERT ... WHERE NOT EXISTS(... ParamValue NOT LIKE ...)
-- re-inserts an unchanged value, which a unique key would turn into a duplicate-key error.
CREATE TABLE IF NOT EXISTS GlobalParam (
  ID         INT            NOT NULL AUTO_INCREMENT,
  BaseName   VARCHAR(64)    NOT NULL DEFAULT '',
  BranchID   INT            NOT NULL DEFAULT 0,
  ParamName  VARCHAR(100)   NOT NULL,
  ParamValue VARCHAR(1000)  NOT NULL DEFAULT '',
  Comment    VARCHAR(255)   NOT NULL DEFAULT '',
  ModifDate  DATETIME       NULL DEFAULT NULL,
  PRIMARY KEY (ID),
  KEY IX_GlobalParam_Name (BaseName, BranchID, ParamName)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Numbered T-SQL scripts for the local SQL Server database: UpdateBase/maxId -> MAX(ID);
-- UpdateBase/dbUpdates {LocalUpdateBaseNum} -> ID, CommandText, Status, Comment, ModifDate for
-- ID > LocalUpdateBaseNum. Status: 0 stop, 1 run, 2 skip. Line breaks in CommandText may be
-- written as the two characters '¤¤'.
CREATE TABLE IF NOT EXISTS UpdateBase (
  ID          INT           NOT NULL AUTO_INCREMENT,
  CommandText MEDIUMTEXT    NOT NULL,
  Status      INT           NOT NULL DEFAULT 0,
  Comment     VARCHAR(255)  NOT NULL DEFAULT '',
  ModifDate   DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
  PRIMARY KEY (ID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Numbered MySQL scripts for this database: UpdateMySQLBase/maxIdStatusGT0 -> MAX(ID) WHERE
-- Status > 0; UpdateMySQLBase/run {ID} runs CommandText of that ID. The number applied so far
-- is kept in Param 'UpdateMySQLBase'.
CREATE TABLE IF NOT EXISTS UpdateMySQLBase (
  ID          INT           NOT NULL AUTO_INCREMENT,
  CommandText MEDIUMTEXT    NOT NULL,
  Status      INT           NOT NULL DEFAULT 0,
  Comment     VARCHAR(255)  NOT NULL DEFAULT '',
  ModifDate   DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
  PRIMARY KEY (ID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Catalog tables copied from the center's SQL Server (SynchroProducts):
-- REPLACE INTO by ID, so the IDs come from SQL Server and are the primary keys.
CREATE TABLE IF NOT EXISTS Products (
  ProductID     INT            NOT NULL,
  ProductName   VARCHAR(255)   NOT NULL DEFAULT '',
  ProductPrice  DECIMAL(12,4)  NOT NULL DEFAULT 0,
  DimensionID   INT            NOT NULL DEFAULT 0,
  DrawingSizeID INT            NOT NULL DEFAULT 0,
  JobTypeID     INT            NOT NULL DEFAULT 0,
  DiscountNo    TINYINT(1)     NOT NULL DEFAULT 0,
  ModifDate     DATETIME       NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (ProductID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS Dimension (
  DimensionID   INT           NOT NULL,
  DimensionName VARCHAR(100)  NOT NULL DEFAULT '',
  ModifDate     DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (DimensionID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS DrawingSizes (
  DrawingSizeID   INT           NOT NULL,
  DrawingSizeName VARCHAR(100)  NOT NULL DEFAULT '',
  ModifDate       DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (DrawingSizeID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS JobTypes (
  JobTypeID   INT           NOT NULL,
  JobTypeName VARCHAR(100)  NOT NULL DEFAULT '',
  ModifDate   DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (JobTypeID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Keyed on JobTypeID alone: the code walks, replaces and deletes it by JobTypeID.
CREATE TABLE IF NOT EXISTS JobTypesForSize (
  JobTypeID     INT           NOT NULL,
  DrawingSizeID INT           NOT NULL DEFAULT 0,
  JobTypeName   VARCHAR(100)  NOT NULL DEFAULT '',
  ModifDate     DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (JobTypeID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- The center's casual-customer price list (SynchroPriceList); IDs and NN
-- come from SQL Server (REPLACE INTO / DELETE by key). System/showTables {TableName} only checks
-- that a table exists.
CREATE TABLE IF NOT EXISTS PriceList (
  PriceListID INT           NOT NULL,
  PriceName   VARCHAR(100)  NOT NULL DEFAULT '',
  ModifDate   DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ConID       INT           NOT NULL DEFAULT 0,
  PRIMARY KEY (PriceListID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS PriceListItem (
  NN           INT            NOT NULL,
  PriceListID  INT            NOT NULL,
  ProductID    INT            NOT NULL DEFAULT 0,
  ProductName  VARCHAR(255)   NOT NULL DEFAULT '',
  ProductPrice DECIMAL(12,4)  NOT NULL DEFAULT 0,
  DiscountNo   TINYINT(1)     NOT NULL DEFAULT 0,
  PRIMARY KEY (NN),
  KEY IX_PriceListItem_PriceListID (PriceListID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Branch documents (SynchroBranchOrders). A branch writes them with
-- GeneralID = Branch * 1000000 + local document ID (INSERT IGNORE, so GeneralID is the key);
-- TypeDocument 0 invoice, 1 invoice-receipt, 2 receipt, 3 credit. ExportID: 0 being written,
-- 1 complete (the center imports these), 2 imported by the center.
CREATE TABLE IF NOT EXISTS DocumentsBranches (
  GeneralID       INT            NOT NULL,
  DocumentID      INT            NOT NULL DEFAULT 0,
  BranchID        INT            NOT NULL DEFAULT 0,
  TypeDocument    INT            NOT NULL DEFAULT 0,
  ClientID        INT            NOT NULL DEFAULT 0,
  TotalSum        DECIMAL(12,2)  NOT NULL DEFAULT 0,
  Discount        DECIMAL(12,2)  NOT NULL DEFAULT 0,
  DiscountSum     DECIMAL(12,2)  NOT NULL DEFAULT 0,
  DiscountPercent DECIMAL(6,2)   NOT NULL DEFAULT 0,
  TaxPercent      DECIMAL(6,2)   NOT NULL DEFAULT 0,
  TaxSum          DECIMAL(12,2)  NOT NULL DEFAULT 0,
  ToPay           DECIMAL(12,2)  NOT NULL DEFAULT 0,
  Original        INT            NOT NULL DEFAULT 0,
  DocumentDate    DATETIME       NULL DEFAULT NULL,
  ReceiptID       INT            NOT NULL DEFAULT 0,
  ToName          VARCHAR(255)   NOT NULL DEFAULT '',
  ProjectID       INT            NOT NULL DEFAULT 0,
  ExportID        INT            NOT NULL DEFAULT 0,
  ExportDate      DATETIME       NULL DEFAULT NULL,
  Comments        TEXT           NOT NULL DEFAULT '',
  Address         VARCHAR(255)   NOT NULL DEFAULT '',
  IdentityNumber  INT            NOT NULL DEFAULT 0,
  City            VARCHAR(100)   NOT NULL DEFAULT '',
  IndexCode       VARCHAR(20)    NOT NULL DEFAULT '',
  InfoID          INT            NOT NULL DEFAULT 0,
  LogDebitID      INT            NOT NULL DEFAULT 0,
  IsScan          TINYINT(1)     NOT NULL DEFAULT 0,
  EMail           TINYINT(1)     NOT NULL DEFAULT 0,
  IsDigital       TINYINT(1)     NOT NULL DEFAULT 0,
  ZetDate         DATETIME       NULL DEFAULT NULL,
  ZetID           INT            NOT NULL DEFAULT 0,
  PRIMARY KEY (GeneralID),
  KEY IX_DocumentsBranches_ExportID (ExportID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS DocumentBranchDetails (
  NN           INT            NOT NULL AUTO_INCREMENT,
  GeneralID    INT            NOT NULL,
  DocumentID   INT            NOT NULL DEFAULT 0,
  BranchID     INT            NOT NULL DEFAULT 0,
  ProductName  VARCHAR(255)   NOT NULL DEFAULT '',
  ProductPrice DECIMAL(12,4)  NOT NULL DEFAULT 0,
  Length       DECIMAL(12,3)  NOT NULL DEFAULT 0,
  Width        DECIMAL(12,3)  NOT NULL DEFAULT 0,
  Quantity     DECIMAL(12,3)  NOT NULL DEFAULT 0,
  Sources      DECIMAL(12,3)  NOT NULL DEFAULT 0,
  TotalSum     DECIMAL(12,2)  NOT NULL DEFAULT 0,
  ToPay        DECIMAL(12,2)  NOT NULL DEFAULT 0,
  DimensionID  INT            NOT NULL DEFAULT 0,
  Discount     DECIMAL(12,2)  NOT NULL DEFAULT 0,
  ProductID    INT            NOT NULL DEFAULT 0,
  PRIMARY KEY (NN),
  KEY IX_DocumentBranchDetails_GeneralID (GeneralID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS DocumentBranchReceiptsDetails (
  NN              INT            NOT NULL AUTO_INCREMENT,
  GeneralID       INT            NOT NULL,
  BranchID        INT            NOT NULL DEFAULT 0,
  DocumentID      INT            NOT NULL DEFAULT 0,
  DatePayment     DATETIME       NULL DEFAULT NULL,
  TypePayment     VARCHAR(50)    NOT NULL DEFAULT '',
  TotalSum        DECIMAL(12,2)  NOT NULL DEFAULT 0,
  Account         VARCHAR(50)    NOT NULL DEFAULT '',
  Branch          VARCHAR(50)    NOT NULL DEFAULT '',
  Bank            VARCHAR(50)    NOT NULL DEFAULT '',
  TypeCreditCard  VARCHAR(50)    NOT NULL DEFAULT '',
  NumberDocument  VARCHAR(50)    NOT NULL DEFAULT '',
  Valid           VARCHAR(20)    NOT NULL DEFAULT '',
  Status          INT            NOT NULL DEFAULT 0,
  DateModifStatus DATETIME       NULL DEFAULT NULL,
  CheckDepositsID INT            NOT NULL DEFAULT 0,
  BankID          INT            NOT NULL DEFAULT 0,
  NumberPayments  INT            NOT NULL DEFAULT 0,
  FirstPayment    DECIMAL(12,2)  NOT NULL DEFAULT 0,
  ExportID        INT            NOT NULL DEFAULT 0,
  PRIMARY KEY (NN),
  KEY IX_DocumentBranchReceiptsDetails_GeneralID (GeneralID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Internet payments of web orders, read only through procedure GetInternetPay
-- (CheckInternetPay). One row per payment; ModifDate moves on every change.
-- IsInternetPayment is copied into the local TblBlanks.IsInternetPayment (1 = paid on the web);
-- Status 4 (payment cancelled/refunded) makes the program store 0 instead.
-- Procedure/checkStructureBase reports IsInternetPayment = 1 when this table exists and
-- IsBranchOrders = 1 when DocumentsBranches exists.
CREATE TABLE IF NOT EXISTS InternetPay (
  PaymentID         INT       NOT NULL AUTO_INCREMENT,
  OrderID           INT       NOT NULL,                 -- TblBlanks.ID
  IsInternetPayment INT       NOT NULL DEFAULT 1,
  Status            INT       NOT NULL DEFAULT 0,
  ModifDate         DATETIME  NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
  PRIMARY KEY (PaymentID),
  KEY IX_InternetPay_OrderID (OrderID),
  KEY IX_InternetPay_ModifDate (ModifDate)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Called with CommandType.StoredProcedure and one parameter dLastSynchro; the rows are read by
-- position: 0 order ID, 1 payment flag, 2 change date (formatted as a date), 3 payment status.
DROP PROCEDURE IF EXISTS GetInternetPay;
DELIMITER //
CREATE PROCEDURE GetInternetPay(dLastSynchro DATETIME)
BEGIN
  SELECT OrderID, IsInternetPayment, ModifDate, Status
    FROM InternetPay
   WHERE ModifDate > IFNULL(dLastSynchro, '1900-01-01')
   ORDER BY ModifDate, PaymentID;
END //
DELIMITER ;
