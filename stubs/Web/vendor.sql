-- Store of the digital-print vendor's stand-in (stubs/Web/Vendor.cs): its shops, their clients, orders and photo orders.
CREATE DATABASE IF NOT EXISTS dpvendor CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
USE dpvendor;

-- One row a shop; Shop is the shop's DpBaseName, which its service code is made from.
CREATE TABLE IF NOT EXISTS settings (
  Shop VARCHAR(64) NOT NULL PRIMARY KEY,
  StartNumber BIGINT NOT NULL DEFAULT 0,          -- getStartNumber: the shop's order IDs for vendor orders start here
  RandomClientNum INT NOT NULL DEFAULT 0          -- getRandomClientNum: the shop's ClientNum for occasional clients
);

-- The vendor's registered clients and their link to the shop's own client (set by clientAdded).
CREATE TABLE IF NOT EXISTS clients (
  Shop VARCHAR(64) NOT NULL,
  ClientID INT NOT NULL,                          -- the vendor's client ID (the shop keeps it as ClientDP)
  ClientNum INT NULL,                             -- the shop's ClientNum once the shop added the client
  OriginalID INT NULL,                            -- the shop's ClientID once added
  AddedDate DATETIME NULL,
  PRIMARY KEY (Shop, ClientID)
);

-- The vendor's orders; ID is the order's number in the shop (from StartNumber up), RealID the vendor's own.
CREATE TABLE IF NOT EXISTS orders (
  ID INT NOT NULL PRIMARY KEY,
  RealID BIGINT NOT NULL,
  Shop VARCHAR(64) NOT NULL,
  ClientID INT NOT NULL DEFAULT 0,                -- 0: an occasional client (the order carries the shop's RandomClientNum)
  ClientName VARCHAR(100) NOT NULL DEFAULT '',
  ClientPhone VARCHAR(100) NOT NULL DEFAULT '',
  ClientCity VARCHAR(100) NOT NULL DEFAULT '',
  ClientAddress VARCHAR(100) NOT NULL DEFAULT '', -- the client's identity number when numeric
  ClientEMail VARCHAR(100) NOT NULL DEFAULT '',
  ClientCompany VARCHAR(100) NOT NULL DEFAULT '',
  Branch INT NOT NULL DEFAULT 0,
  PaymentName VARCHAR(100) NOT NULL DEFAULT '',
  PaymentPhone VARCHAR(100) NOT NULL DEFAULT '',
  PaymentAddress VARCHAR(255) NOT NULL DEFAULT '',
  PaymentProject VARCHAR(255) NOT NULL DEFAULT '',
  Description VARCHAR(2000) NOT NULL DEFAULT '',  -- the work, shown on the printable form
  FinalOrderPrice DECIMAL(12,2) NOT NULL DEFAULT 0,   -- with VAT
  OrderVat DECIMAL(5,2) NOT NULL DEFAULT 17,
  Date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ReadyToExportDate DATETIME NULL,                -- NULL: not yet for the shop
  InBookkeeping TINYINT(1) NOT NULL DEFAULT 0,    -- updateInBookkeepingAndDocNum
  ReceiptID INT NULL,
  Paid TINYINT(1) NOT NULL DEFAULT 0,             -- updatePaidAndDocNum / updatePaidAndDocNumAlternate
  DocText VARCHAR(255) NOT NULL DEFAULT '',
  DocTextAlternate VARCHAR(255) NOT NULL DEFAULT '',
  PaidDate DATETIME NULL,
  Returned TINYINT(1) NOT NULL DEFAULT 0,         -- returnOrdersDP
  ReturnedDate DATETIME NULL,
  UNIQUE KEY (RealID),
  KEY (Shop, ReadyToExportDate)
);

-- Photo-product orders of the uploader; the zips are in the file store under vendor/photos/.
CREATE TABLE IF NOT EXISTS photo_orders (
  Shop VARCHAR(64) NOT NULL,
  orderID INT NOT NULL,
  productNum INT NOT NULL,
  updated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ZipFile VARCHAR(255) NOT NULL,                  -- served as https://upload.vendor.example/photos/<ZipFile>
  ResizedZipFile VARCHAR(255) NULL,               -- getResizedOrders; NULL: the same as ZipFile
  PRIMARY KEY (Shop, orderID, productNum),
  KEY (Shop, updated)
);

-- The shop of the sample INI (DpBaseName dpshop): its vendor orders are numbered from 100000.
INSERT INTO settings (Shop, StartNumber, RandomClientNum) VALUES ('dpshop', 100000, 0);
