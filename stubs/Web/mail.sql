-- mailservice: the store of the mail service stand-in (stubs/Web/Mail.cs, https://mailservices.example/*.php); column names are the wire names.

DROP DATABASE IF EXISTS mailservice;
CREATE DATABASE mailservice CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
USE mailservice;

-- updateuser.php: the sender's mailbox and program login; companyID 0 when not sent.
CREATE TABLE users (
  companyID     INT          NOT NULL DEFAULT 0,
  login         VARCHAR(100) NOT NULL,
  password      VARCHAR(200) NULL,
  userID        INT          NULL,
  emailLogin    VARCHAR(200) NULL,
  emailPassword VARCHAR(200) NULL,
  email         VARCHAR(200) NULL,
  name          VARCHAR(200) NULL,
  admin         TINYINT      NOT NULL DEFAULT 0,
  updated       DATETIME     NOT NULL,
  PRIMARY KEY (companyID, login),
  KEY (email)
);

-- updatebcc.php: recipients, with how often they were announced.
CREATE TABLE bcc (
  email   VARCHAR(200) NOT NULL PRIMARY KEY,
  sent    INT          NOT NULL DEFAULT 1,
  updated DATETIME     NOT NULL
);

-- adddocinfo.php: documents sent by mail; moved is set by movemails.php.
CREATE TABLE docinfo (
  id          INT          NOT NULL AUTO_INCREMENT PRIMARY KEY,
  targetEmail VARCHAR(200) NOT NULL,
  docs        TEXT         NULL,
  companyID   INT          NOT NULL DEFAULT 0,
  sent        DATETIME     NOT NULL,
  moved       DATETIME     NULL,
  KEY (companyID, moved)
);

-- approvedoc.php (the link CreateApproveDocLink makes); read by docapproved, docapproveddate, docsbydateapproved.
CREATE TABLE approvals (
  companyID   INT          NOT NULL,
  email       VARCHAR(200) NOT NULL,
  docID       VARCHAR(50)  NOT NULL,
  approveDate DATETIME     NOT NULL,
  name        VARCHAR(100) NULL,
  surname     VARCHAR(100) NULL,
  PRIMARY KEY (companyID, email, docID),
  KEY (companyID, approveDate)
);

-- setpaiddoc.php (PaidDoc; delete=1 removes the row): docType bill*, invoice* or order* marks the row of that table as paid.
CREATE TABLE paiddocs (
  companyID INT         NOT NULL,
  docType   VARCHAR(50) NOT NULL,
  id        INT         NOT NULL,
  clientID  INT         NOT NULL DEFAULT 0,
  paidDate  DATETIME    NULL,
  PRIMARY KEY (companyID, docType, id)
);

-- updateclient.php (ClientInfo).
CREATE TABLE clients (
  id          INT          NOT NULL,
  companyID   INT          NOT NULL,
  clientName  VARCHAR(200) NULL,
  clientEmail VARCHAR(200) NULL,
  adminID     INT          NOT NULL DEFAULT 0,
  clientNum   INT          NOT NULL DEFAULT 0,
  PRIMARY KEY (companyID, id),
  KEY (companyID, clientEmail)
);

-- updateinvoice.php (InvoiceInfo), read by getpaidinvoices.php; columns in the class's order.
CREATE TABLE invoices (
  id          INT          NOT NULL,
  clientID    INT          NOT NULL DEFAULT 0,
  companyID   INT          NOT NULL,
  orderID     INT          NOT NULL DEFAULT 0,
  toPay       DOUBLE       NOT NULL DEFAULT 0,
  totalToPay  DOUBLE       NOT NULL DEFAULT 0,
  invoiceDate DATETIME     NULL,
  projectName VARCHAR(200) NULL,
  receiptID   INT          NOT NULL DEFAULT 0,
  dueDate     DATETIME     NULL,
  PRIMARY KEY (companyID, id),
  KEY (companyID, clientID)
);

-- updatebill.php (BillInfo), read by getpaidbills.php; columns in the class's order.
CREATE TABLE bills (
  id             INT          NOT NULL,
  clientID       INT          NOT NULL DEFAULT 0,
  companyID      INT          NOT NULL,
  orderID        INT          NOT NULL DEFAULT 0,
  identityNumber INT          NOT NULL DEFAULT 0,
  toPay          DOUBLE       NOT NULL DEFAULT 0,
  totalToPay     DOUBLE       NOT NULL DEFAULT 0,
  billDate       DATETIME     NULL,
  projectName    VARCHAR(200) NULL,
  invoiceID      INT          NOT NULL DEFAULT 0,
  dueDate        DATETIME     NULL,
  PRIMARY KEY (companyID, id),
  KEY (companyID, clientID)
);

-- Internet orders (OrderInfo), read by getpaidorders.php; the library writes none. items and summary hold
-- the JSON of List<CalculationItem> and CalculationSummary.
CREATE TABLE orders (
  id          INT          NOT NULL,
  clientID    INT          NOT NULL DEFAULT 0,
  companyID   INT          NOT NULL,
  orderID     INT          NOT NULL DEFAULT 0,
  toPay       DOUBLE       NOT NULL DEFAULT 0,
  totalToPay  DOUBLE       NOT NULL DEFAULT 0,
  billDate    DATETIME     NULL,
  projectName VARCHAR(200) NULL,
  dueDate     DATETIME     NULL,
  items       LONGTEXT     NULL,
  summary     LONGTEXT     NULL,
  PRIMARY KEY (companyID, id),
  KEY (companyID, clientID)
);

-- getlink.php (link = the payment URL, expires NULL) and gettemplink.php (clientID, renesi, expires a day later).
CREATE TABLE links (
  code      CHAR(10)      NOT NULL PRIMARY KEY,
  companyID INT           NOT NULL,
  link      VARCHAR(2000) NULL,
  clientID  INT           NULL,
  renesi    TINYINT       NULL,
  created   DATETIME      NOT NULL,
  expires   DATETIME      NULL,
  KEY (companyID)
);

-- notifier.php: info (NotificationText header/footer), type (NotificationType as int), companyID.
CREATE TABLE notifications (
  id        INT      NOT NULL AUTO_INCREMENT PRIMARY KEY,
  companyID INT      NOT NULL,
  type      INT      NOT NULL,
  header    TEXT     NULL,
  footer    TEXT     NULL,
  created   DATETIME NOT NULL
);

-- movemails.php: each run, for a company (and a mailbox email, if given), with what it moved.
CREATE TABLE moves (
  id        INT          NOT NULL AUTO_INCREMENT PRIMARY KEY,
  companyID INT          NOT NULL,
  email     VARCHAR(200) NULL,
  mailboxes INT          NOT NULL,
  mails     INT          NOT NULL,
  moved     DATETIME     NOT NULL
);

-- getlogo.php: a company's logo as base64 text.
CREATE TABLE logos (
  companyID INT      NOT NULL PRIMARY KEY,
  logo      LONGTEXT NOT NULL
);

-- mailchecker.php: addresses or hosts that answer NotValid.
CREATE TABLE notvalid (
  address VARCHAR(200) NOT NULL PRIMARY KEY
);
