-- CopyMaster: schema of the local SQL Server database the program syncs, loaded through the SQL Server stand-in.
CREATE DATABASE CopyMaster
GO
USE CopyMaster
GO

CREATE TABLE dbo.TblBlanks (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    BranchId int NULL DEFAULT (0),
    Address nvarchar(255) NULL,
    Owner nvarchar(255) NULL,
    Telephone nvarchar(100) NULL,
    Client nvarchar(255) NULL,
    Project nvarchar(255) NULL,
    Email nvarchar(255) NULL,
    Payment nvarchar(255) NULL,
    PaymentAddr nvarchar(255) NULL,
    PaymentPhone nvarchar(100) NULL,
    FileInfo nvarchar(max) NOT NULL DEFAULT (''),
    DocInfo nvarchar(max) NOT NULL DEFAULT (''),
    RequestType int NOT NULL DEFAULT (0),
    PaperType int NOT NULL DEFAULT (0),
    PaperComment nvarchar(max) NOT NULL DEFAULT (''),
    Thickness nvarchar(50) NULL,
    ColourNumber nvarchar(50) NULL,
    PenInfo nvarchar(max) NOT NULL DEFAULT (''),
    SendTo nvarchar(max) NOT NULL DEFAULT (''),
    Status int NOT NULL DEFAULT (0),
    Sent datetime NOT NULL DEFAULT (getdate()),
    IsCancelled bit NOT NULL DEFAULT (0),
    CancelReason nvarchar(max) NOT NULL DEFAULT (''),
    ConfirmDate datetime NULL,
    DstDelCompany nvarchar(255) NULL,
    DstDelName nvarchar(255) NULL,
    DstDelPhone nvarchar(100) NULL,
    DstDelAddress nvarchar(255) NULL,
    DstDelCity nvarchar(100) NULL,
    DstDelComments nvarchar(max) NULL,
    SrcDelCompany nvarchar(255) NULL,
    SrcDelName nvarchar(255) NULL,
    SrcDelPhone nvarchar(100) NULL,
    SrcDelWtg nvarchar(100) NULL,
    SrcDelAddress nvarchar(255) NULL,
    SrcDelCity nvarchar(100) NULL,
    SrcDelComments nvarchar(max) NULL,
    ClientID int NULL,
    ProjectID int NULL,
    ArchitectID int NULL,
    Codes nvarchar(max) NULL,
    FileDownloadStatus int NOT NULL DEFAULT (0),
    State int NOT NULL DEFAULT (0),
    CodesChanged tinyint NOT NULL DEFAULT (0),
    OperatorId int NULL,
    ApproveDate datetime NULL,
    AdministratorId int NULL,
    AllowedBy nvarchar(100) NULL,
    DoneBy nvarchar(100) NULL,
    IsAlternate int NOT NULL DEFAULT (0),
    AlternateID nvarchar(50) NULL,
    CommentsRt nvarchar(max) NULL,
    ModifDate datetime NOT NULL DEFAULT (getdate()),
    Executing bit NOT NULL DEFAULT (0),
    IsPrinted bit NOT NULL DEFAULT (0),
    IsUrgent bit NOT NULL DEFAULT (0),
    UserID int NULL,
    PaidInBranch int NULL,
    DigitalPrint bit NOT NULL DEFAULT (0),
    SumDP float NOT NULL DEFAULT (0),
    IsInternetPayment int NOT NULL DEFAULT (0),
    IsInternetPaymentUpdated datetime NULL,
    IsPaidOnline bit NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.TblBlanksArc (
    ID int NOT NULL PRIMARY KEY,
    BaseID int NOT NULL
)
GO

CREATE TABLE dbo.OrderForms (
    OrderID int NOT NULL PRIMARY KEY,
    Form nvarchar(max) NULL,
    Scan varbinary(max) NULL,
    FileDate datetime NULL,
    ModifDate datetime NULL DEFAULT (getdate()),
    State int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.OrderFormsArc (
    OrderID int NOT NULL PRIMARY KEY,
    BaseID int NOT NULL
)
GO

CREATE TABLE dbo.ArcBases (
    BaseID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    BaseName nvarchar(128) NOT NULL
)
GO

CREATE TABLE dbo.Param (
    ParamID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ParamName nvarchar(100) NOT NULL,
    ParamValue nvarchar(1000) NOT NULL DEFAULT (''),
    Comment nvarchar(255) NOT NULL DEFAULT ('')
)
GO

CREATE TABLE dbo.ScanFiles (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FileName nvarchar(255) NOT NULL,
    FileDate datetime NULL,
    FileSize int NULL DEFAULT (0),
    ModifDate datetime NULL DEFAULT (getdate()),
    Status int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.TblBranches (
    ID int NOT NULL PRIMARY KEY,
    Name nvarchar(100) NULL
)
GO

CREATE TABLE dbo.Products (
    ProductID int NOT NULL PRIMARY KEY,
    ProductName nvarchar(250) NOT NULL DEFAULT (''),
    ProductPrice money NOT NULL DEFAULT (0),
    DimensionID int NOT NULL DEFAULT (0),
    DrawingSizeID int NOT NULL DEFAULT (0),
    JobTypeID int NOT NULL DEFAULT (0),
    DiscountNo bit NOT NULL DEFAULT (0),
    ModifDate datetime NOT NULL DEFAULT (getdate())
)
GO

CREATE TABLE dbo.Dimension (
    DimensionID int NOT NULL PRIMARY KEY,
    DimensionName nvarchar(100) NOT NULL DEFAULT (''),
    ModifDate datetime NOT NULL DEFAULT (getdate())
)
GO

CREATE TABLE dbo.DrawingSizes (
    DrawingSizeID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DrawingSizeName nvarchar(100) NOT NULL DEFAULT (''),
    ModifDate datetime NOT NULL DEFAULT (getdate())
)
GO

CREATE TABLE dbo.JobTypes (
    JobTypeID int NOT NULL PRIMARY KEY,
    JobTypeName nvarchar(100) NOT NULL DEFAULT (''),
    ModifDate datetime NOT NULL DEFAULT (getdate())
)
GO

CREATE TABLE dbo.JobTypesForSize (
    JobTypeID int NOT NULL PRIMARY KEY,
    DrawingSizeID int NOT NULL DEFAULT (0),
    JobTypeName nvarchar(100) NOT NULL DEFAULT (''),
    ModifDate datetime NOT NULL DEFAULT (getdate())
)
GO

CREATE TABLE dbo.PriceList (
    PriceListID int NOT NULL PRIMARY KEY,
    PriceName nvarchar(100) NOT NULL DEFAULT (''),
    ModifDate datetime NOT NULL DEFAULT (getdate()),
    ConID int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.PriceListItem (
    NN int NOT NULL PRIMARY KEY,
    PriceListID int NOT NULL,
    ProductID int NOT NULL DEFAULT (0),
    ProductName nvarchar(250) NOT NULL DEFAULT (''),
    ProductPrice money NOT NULL DEFAULT (0),
    DiscountNo bit NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.Orders (
    OrderID int NOT NULL PRIMARY KEY,
    OrderNum int NOT NULL,
    OrderDate datetime NULL,
    BillID int NULL,
    InvoiceID int NULL,
    IsDigital bit NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.Bills (
    BillID int NOT NULL PRIMARY KEY,
    BillDate datetime NULL,
    InvoiceID int NULL,
    ReceiptID int NULL,
    OutsiderInvoice nvarchar(50) NULL
)
GO

CREATE TABLE dbo.CashDesksZet (
    ZetID int NOT NULL PRIMARY KEY,
    ZetDate datetime NULL
)
GO

CREATE TABLE dbo.Invoices (
    InvoiceID int NOT NULL PRIMARY KEY,
    InvoiceDate datetime NULL,
    ClientID int NOT NULL DEFAULT (0),
    TotalSum money NOT NULL DEFAULT (0),
    Discount money NOT NULL DEFAULT (0),
    DiscountSum money NOT NULL DEFAULT (0),
    DiscountPercent decimal(18,2) NOT NULL DEFAULT (0),
    TaxPercent decimal(18,2) NOT NULL DEFAULT (0),
    TaxSum money NOT NULL DEFAULT (0),
    ToPay money NOT NULL DEFAULT (0),
    Original int NOT NULL DEFAULT (0),
    ReceiptID int NOT NULL DEFAULT (0),
    ToName nvarchar(250) NOT NULL DEFAULT (''),
    ProjectID int NOT NULL DEFAULT (0),
    ExportID int NOT NULL DEFAULT (0),
    ExportDate datetime NULL,
    Comments nvarchar(max) NOT NULL DEFAULT (''),
    Address nvarchar(250) NOT NULL DEFAULT (''),
    IdentityNumber int NOT NULL DEFAULT (0),
    City nvarchar(100) NOT NULL DEFAULT (''),
    IndexCode nvarchar(20) NOT NULL DEFAULT (''),
    InfoID int NOT NULL DEFAULT (0),
    LogDebitID int NOT NULL DEFAULT (0),
    IsScan bit NOT NULL DEFAULT (0),
    EMail bit NOT NULL DEFAULT (0),
    IsDigital bit NOT NULL DEFAULT (0),
    ZetID int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.InvoicesRandomDetails (
    NN int NOT NULL PRIMARY KEY,
    InvoiceRandomID int NOT NULL,
    ProductName nvarchar(250) NOT NULL DEFAULT (''),
    ProductPrice money NOT NULL DEFAULT (0),
    Length float NOT NULL DEFAULT (0),
    Width float NOT NULL DEFAULT (0),
    Quantity float NOT NULL DEFAULT (0),
    Sources float NOT NULL DEFAULT (0),
    TotalSum money NOT NULL DEFAULT (0),
    ToPay money NOT NULL DEFAULT (0),
    DimensionID int NOT NULL DEFAULT (0),
    Discount money NOT NULL DEFAULT (0),
    ProductID int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.InvoicesReceipts (
    InvoiceReceiptID int NOT NULL PRIMARY KEY,
    InvoiceReceiptDate datetime NULL,
    ClientID int NOT NULL DEFAULT (0),
    TotalSum money NOT NULL DEFAULT (0),
    Discount money NOT NULL DEFAULT (0),
    DiscountSum money NOT NULL DEFAULT (0),
    TaxPercent decimal(18,2) NOT NULL DEFAULT (0),
    TaxSum money NOT NULL DEFAULT (0),
    ToPay money NOT NULL DEFAULT (0),
    Original int NOT NULL DEFAULT (0),
    ToName nvarchar(250) NOT NULL DEFAULT (''),
    Comments nvarchar(max) NOT NULL DEFAULT (''),
    Address nvarchar(250) NOT NULL DEFAULT (''),
    IdentityNumber int NOT NULL DEFAULT (0),
    City nvarchar(100) NOT NULL DEFAULT (''),
    IndexCode nvarchar(20) NOT NULL DEFAULT (''),
    IsScan bit NOT NULL DEFAULT (0),
    EMail bit NOT NULL DEFAULT (0),
    IsDigital bit NOT NULL DEFAULT (0),
    ZetID int NOT NULL DEFAULT (0),
    ProjectID int NOT NULL DEFAULT (0),
    ExportID int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.Receipts (
    ReceiptID int NOT NULL PRIMARY KEY,
    DatetReceipt datetime NULL,
    ClientID int NOT NULL DEFAULT (0),
    TotalSum money NOT NULL DEFAULT (0),
    Original int NOT NULL DEFAULT (0),
    ToName nvarchar(250) NOT NULL DEFAULT (''),
    Comments nvarchar(max) NOT NULL DEFAULT (''),
    Address nvarchar(250) NOT NULL DEFAULT (''),
    IdentityNumber int NOT NULL DEFAULT (0),
    City nvarchar(100) NOT NULL DEFAULT (''),
    IndexCode nvarchar(20) NOT NULL DEFAULT (''),
    IsScan bit NOT NULL DEFAULT (0),
    EMail bit NOT NULL DEFAULT (0),
    ZetID int NOT NULL DEFAULT (0),
    ExportID int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.ReceiptsDetails (
    NN int NOT NULL PRIMARY KEY,
    ReceiptID int NOT NULL,
    DatePayment datetime NULL,
    TypePayment nvarchar(50) NOT NULL DEFAULT (''),
    TotalSum money NOT NULL DEFAULT (0),
    Account nvarchar(50) NOT NULL DEFAULT (''),
    Branch nvarchar(50) NOT NULL DEFAULT (''),
    Bank nvarchar(50) NOT NULL DEFAULT (''),
    TypeCreditCard nvarchar(50) NOT NULL DEFAULT (''),
    NumberDocument nvarchar(50) NOT NULL DEFAULT (''),
    Valid nvarchar(20) NOT NULL DEFAULT (''),
    Status int NOT NULL DEFAULT (0),
    DateModifStatus datetime NULL,
    CheckDepositsID int NOT NULL DEFAULT (0),
    NumberPayments int NOT NULL DEFAULT (0),
    FirstPayment money NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.Credits (
    CreditID int NOT NULL PRIMARY KEY,
    CreditDate datetime NULL,
    ClientID int NOT NULL DEFAULT (0),
    TotalSum money NOT NULL DEFAULT (0),
    Discount money NOT NULL DEFAULT (0),
    DiscountSum money NOT NULL DEFAULT (0),
    TaxPercent decimal(18,2) NOT NULL DEFAULT (0),
    TaxSum money NOT NULL DEFAULT (0),
    ToPay money NOT NULL DEFAULT (0),
    Original int NOT NULL DEFAULT (0),
    ToName nvarchar(250) NOT NULL DEFAULT (''),
    Comments nvarchar(max) NOT NULL DEFAULT (''),
    Address nvarchar(250) NOT NULL DEFAULT (''),
    IdentityNumber int NOT NULL DEFAULT (0),
    City nvarchar(100) NOT NULL DEFAULT (''),
    IndexCode nvarchar(20) NOT NULL DEFAULT (''),
    IsScan bit NOT NULL DEFAULT (0),
    EMail bit NOT NULL DEFAULT (0),
    ZetID int NOT NULL DEFAULT (0),
    ExportID int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.ClosingDocuments (
    NN int NOT NULL PRIMARY KEY,
    ReceiptID int NOT NULL DEFAULT (0),
    InvoiceID int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.DocumentsBranches (
    GeneralID int NOT NULL PRIMARY KEY,
    DocumentID int NOT NULL,
    BranchID int NOT NULL,
    ZetID int NOT NULL DEFAULT (0),
    TypeDocument int NOT NULL DEFAULT (0),
    ClientID int NOT NULL DEFAULT (0),
    TotalSum money NOT NULL DEFAULT (0),
    Discount money NOT NULL DEFAULT (0),
    DiscountSum money NOT NULL DEFAULT (0),
    DiscountPercent decimal(18,2) NOT NULL DEFAULT (0),
    TaxPercent decimal(18,2) NOT NULL DEFAULT (0),
    TaxSum money NOT NULL DEFAULT (0),
    ToPay money NOT NULL DEFAULT (0),
    Original int NOT NULL DEFAULT (0),
    DocumentDate datetime NULL,
    ReceiptID int NOT NULL DEFAULT (0),
    ToName nvarchar(250) NOT NULL DEFAULT (''),
    ProjectID int NOT NULL DEFAULT (0),
    ExportID int NOT NULL DEFAULT (0),
    ExportDate datetime NULL,
    Comments nvarchar(max) NOT NULL DEFAULT (''),
    Address nvarchar(250) NOT NULL DEFAULT (''),
    IdentityNumber int NOT NULL DEFAULT (0),
    City nvarchar(100) NOT NULL DEFAULT (''),
    IndexCode nvarchar(20) NOT NULL DEFAULT (''),
    InfoID int NOT NULL DEFAULT (0),
    LogDebitID int NOT NULL DEFAULT (0),
    IsScan bit NOT NULL DEFAULT (0),
    EMail bit NOT NULL DEFAULT (0),
    IsDigital bit NOT NULL DEFAULT (0),
    ZetDate datetime NULL
)
GO

CREATE TABLE dbo.DocumentBranchDetails (
    GeneralID int NOT NULL,
    DocumentID int NOT NULL,
    BranchID int NOT NULL,
    ProductName nvarchar(250) NOT NULL DEFAULT (''),
    ProductPrice money NOT NULL DEFAULT (0),
    Length float NOT NULL DEFAULT (0),
    Width float NOT NULL DEFAULT (0),
    Quantity float NOT NULL DEFAULT (0),
    Sources float NOT NULL DEFAULT (0),
    TotalSum money NOT NULL DEFAULT (0),
    ToPay money NOT NULL DEFAULT (0),
    DimensionID int NOT NULL DEFAULT (0),
    Discount money NOT NULL DEFAULT (0),
    ProductID int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.DocumentBranchReceiptsDetails (
    GeneralID int NOT NULL,
    BranchID int NOT NULL,
    DocumentID int NOT NULL,
    DatePayment datetime NULL,
    TypePayment nvarchar(50) NOT NULL DEFAULT (''),
    TotalSum money NOT NULL DEFAULT (0),
    Account nvarchar(50) NOT NULL DEFAULT (''),
    Branch nvarchar(50) NOT NULL DEFAULT (''),
    Bank nvarchar(50) NOT NULL DEFAULT (''),
    TypeCreditCard nvarchar(50) NOT NULL DEFAULT (''),
    NumberDocument nvarchar(50) NOT NULL DEFAULT (''),
    Valid nvarchar(20) NOT NULL DEFAULT (''),
    Status int NOT NULL DEFAULT (0),
    DateModifStatus datetime NULL,
    CheckDepositsID int NOT NULL DEFAULT (0),
    BankID int NOT NULL DEFAULT (0),
    NumberPayments int NOT NULL DEFAULT (0),
    FirstPayment money NOT NULL DEFAULT (0),
    ExportID int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.Clients (
    ClientID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ClientNum int NOT NULL DEFAULT (0),
    ClientDP int NULL,
    ClientName nvarchar(50) NULL,
    ContactName nvarchar(50) NULL,
    ClientPhone nvarchar(50) NULL,
    ClientFax nvarchar(50) NULL,
    ClientCity nvarchar(50) NULL,
    ClientStreet nvarchar(50) NULL,
    ClientEMail nvarchar(50) NULL,
    IdentityNumber int NULL
)
GO

CREATE TABLE dbo.OnlineReceiptsDetails (
    ReceiptID int NOT NULL,
    OrderID int NOT NULL DEFAULT (0),
    DocID int NOT NULL DEFAULT (0),
    DocType int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.CalculationSummary (
    OrderID int NOT NULL PRIMARY KEY,
    IsRenesi bit NOT NULL DEFAULT (0)
)
GO

CREATE TABLE dbo.AmazonPhoto (
    orderID int NOT NULL,
    productNum int NOT NULL,
    updated datetime NOT NULL DEFAULT (getdate()),
    url nvarchar(max) NOT NULL DEFAULT (''),
    State int NOT NULL DEFAULT (0),
    CONSTRAINT PK_AmazonPhoto PRIMARY KEY (orderID, productNum)
)
GO

CREATE TABLE dbo.Information (
    CompanyID int NOT NULL
)
GO

CREATE TABLE dbo.Confirmations (
    NN int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DocID int NOT NULL,
    ConfirmConsultantID int NULL,
    ConfirmName nvarchar(250) NULL,
    ReceiptDate datetime NULL,
    IsEMail bit NOT NULL DEFAULT (0),
    IsCanceled bit NOT NULL DEFAULT (0),
    EMail nvarchar(50) NULL,
    CreateDate datetime NOT NULL DEFAULT (getdate()),
    TypeDoc int NOT NULL DEFAULT (0)
)
GO

CREATE PROCEDURE dbo.CreateArcBase @BaseName nvarchar(128)
AS
BEGIN
    IF ISNULL(@BaseName, N'') = N''
    BEGIN
        RAISERROR('CreateArcBase: empty archive base name', 16, 1)
        RETURN -1
    END
    IF NOT EXISTS (SELECT name FROM sys.databases WHERE name = @BaseName)
    BEGIN
        EXEC('CREATE DATABASE ' + @BaseName)
        EXEC('CREATE TABLE ' + @BaseName + '.dbo.TblBlanks (
            ID int IDENTITY(1,1) NOT NULL PRIMARY KEY, BranchId int NULL, Address nvarchar(255) NULL, Owner nvarchar(255) NULL,
            Telephone nvarchar(100) NULL, Client nvarchar(255) NULL, Project nvarchar(255) NULL, Email nvarchar(255) NULL,
            Payment nvarchar(255) NULL, PaymentAddr nvarchar(255) NULL, PaymentPhone nvarchar(100) NULL, FileInfo nvarchar(max) NULL,
            DocInfo nvarchar(max) NULL, RequestType int NULL, PaperType int NULL, PaperComment nvarchar(max) NULL,
            Thickness nvarchar(50) NULL, ColourNumber nvarchar(50) NULL, PenInfo nvarchar(max) NULL, SendTo nvarchar(max) NULL,
            Status int NULL, Sent datetime NULL, IsCancelled bit NULL, CancelReason nvarchar(max) NULL, ConfirmDate datetime NULL,
            DstDelCompany nvarchar(255) NULL, DstDelName nvarchar(255) NULL, DstDelPhone nvarchar(100) NULL,
            DstDelAddress nvarchar(255) NULL, DstDelCity nvarchar(100) NULL, DstDelComments nvarchar(max) NULL,
            SrcDelCompany nvarchar(255) NULL, SrcDelName nvarchar(255) NULL, SrcDelPhone nvarchar(100) NULL,
            SrcDelWtg nvarchar(100) NULL, SrcDelAddress nvarchar(255) NULL, SrcDelCity nvarchar(100) NULL,
            SrcDelComments nvarchar(max) NULL, ClientID int NULL, ProjectID int NULL, ArchitectID int NULL, Codes nvarchar(max) NULL,
            FileDownloadStatus int NULL, State int NULL, CodesChanged tinyint NULL, OperatorId int NULL, ApproveDate datetime NULL,
            AdministratorId int NULL, AllowedBy nvarchar(100) NULL, DoneBy nvarchar(100) NULL, IsAlternate int NULL,
            AlternateID nvarchar(50) NULL, CommentsRt nvarchar(max) NULL, ModifDate datetime NULL, Executing bit NULL,
            IsPrinted bit NULL, IsUrgent bit NULL, UserID int NULL, PaidInBranch int NULL, DigitalPrint bit NULL, SumDP float NULL,
            IsInternetPayment int NULL, IsInternetPaymentUpdated datetime NULL, IsPaidOnline bit NULL)')
        EXEC('CREATE TABLE ' + @BaseName + '.dbo.OrderForms (
            OrderID int NOT NULL PRIMARY KEY, Form nvarchar(max) NULL, Scan varbinary(max) NULL,
            FileDate datetime NULL, ModifDate datetime NULL, State int NULL)')
    END
    IF NOT EXISTS (SELECT BaseID FROM ArcBases WHERE BaseName = @BaseName)
        INSERT INTO ArcBases (BaseName) VALUES (@BaseName)
    RETURN 0
END
GO

CREATE PROCEDURE dbo.MoveLostArcRecordToDup
AS
BEGIN
    DECLARE @BaseID int
    DECLARE @BaseName nvarchar(128)
    DECLARE @InBase nvarchar(400)
    SET @BaseID = 0
    WHILE EXISTS (SELECT BaseID FROM ArcBases WHERE BaseID > @BaseID)
    BEGIN
        SELECT TOP 1 @BaseID = BaseID FROM ArcBases WHERE BaseID > @BaseID ORDER BY BaseID
        SELECT @BaseName = BaseName FROM ArcBases WHERE BaseID = @BaseID
        IF EXISTS (SELECT name FROM sys.databases WHERE name = @BaseName)
        BEGIN
            SET @InBase = 'BaseID IN (SELECT BaseID FROM ArcBases WHERE BaseName = N''' + @BaseName + ''')'
            EXEC('DELETE FROM TblBlanksArc WHERE ' + @InBase + ' AND ID NOT IN (SELECT ID FROM ' + @BaseName + '.dbo.TblBlanks)')
            EXEC('DELETE FROM OrderFormsArc WHERE ' + @InBase + ' AND OrderID NOT IN (SELECT OrderID FROM ' + @BaseName + '.dbo.OrderForms)')
            EXEC('DELETE FROM TblBlanks WHERE ID IN (SELECT ID FROM TblBlanksArc WHERE ' + @InBase + ') AND ID IN (SELECT ID FROM ' + @BaseName + '.dbo.TblBlanks)')
            EXEC('DELETE FROM OrderForms WHERE OrderID IN (SELECT OrderID FROM OrderFormsArc WHERE ' + @InBase + ') AND OrderID IN (SELECT OrderID FROM ' + @BaseName + '.dbo.OrderForms)')
        END
        ELSE
        BEGIN
            DELETE FROM TblBlanksArc WHERE BaseID = @BaseID
            DELETE FROM OrderFormsArc WHERE BaseID = @BaseID
        END
    END
    DELETE FROM TblBlanksArc WHERE BaseID NOT IN (SELECT BaseID FROM ArcBases)
    DELETE FROM OrderFormsArc WHERE BaseID NOT IN (SELECT BaseID FROM ArcBases)
    RETURN 0
END
GO

CREATE PROCEDURE dbo.AddClientDP
    @ClientDP int,
    @ClientName nvarchar(50),
    @ContactName nvarchar(50) = NULL,
    @ClientPhone nvarchar(50) = NULL,
    @ClientFax nvarchar(50) = NULL,
    @ClientCity nvarchar(50) = NULL,
    @ClientStreet nvarchar(50) = NULL,
    @ClientEMail nvarchar(50) = NULL,
    @ClientNum int = 0 OUTPUT,
    @ClientID int = 0 OUTPUT,
    @RetCode int = 0 OUTPUT,
    @IdentityNumber int = 0
AS
BEGIN
    SET @ClientNum = 0
    SET @ClientID = 0
    IF ISNULL(@ClientDP, 0) <= 0
    BEGIN
        SET @RetCode = -1
        RETURN -1
    END
    IF EXISTS (SELECT ClientID FROM Clients WHERE ClientDP = @ClientDP)
    BEGIN
        SELECT @ClientID = ClientID FROM Clients WHERE ClientDP = @ClientDP
        SELECT @ClientNum = ClientNum FROM Clients WHERE ClientID = @ClientID
        SET @RetCode = 1
        RETURN 1
    END
    SELECT TOP 1 @ClientNum = ClientNum FROM Clients ORDER BY ClientNum DESC
    SET @ClientNum = ISNULL(@ClientNum, 0) + 1
    INSERT INTO Clients (ClientNum, ClientDP, ClientName, ContactName, ClientPhone, ClientFax, ClientCity, ClientStreet, ClientEMail, IdentityNumber)
    VALUES (@ClientNum, @ClientDP, @ClientName, @ContactName, @ClientPhone, @ClientFax, @ClientCity, @ClientStreet, @ClientEMail, @IdentityNumber)
    SELECT @ClientID = ClientID FROM Clients WHERE ClientDP = @ClientDP
    SET @RetCode = 0
    RETURN 0
END
GO

CREATE PROCEDURE dbo.ConfirmationDocument
    @DocID int,
    @TypeOperation int,
    @NNConfirm int = 0,
    @EMail nvarchar(50) = NULL,
    @ConfirmName nvarchar(250) = NULL,
    @ReceiptDate datetime = NULL
AS
BEGIN
    IF @TypeOperation = 1
    BEGIN
        INSERT INTO Confirmations (DocID, ReceiptDate, IsEMail, IsCanceled, EMail, CreateDate, TypeDoc)
        VALUES (@DocID, NULL, 1, 0, @EMail, GETDATE(), 0)
        RETURN 0
    END
    IF @TypeOperation = 2
    BEGIN
        IF ISNULL(@NNConfirm, 0) > 0
            UPDATE Confirmations SET ReceiptDate = ISNULL(@ReceiptDate, GETDATE()), ConfirmName = @ConfirmName
            WHERE NN = @NNConfirm
        ELSE
            UPDATE Confirmations SET ReceiptDate = ISNULL(@ReceiptDate, GETDATE()), ConfirmName = @ConfirmName
            WHERE DocID = @DocID AND IsEMail = 1 AND TypeDoc = 0 AND ReceiptDate IS NULL
        RETURN 0
    END
    IF @TypeOperation = 3
    BEGIN
        IF ISNULL(@NNConfirm, 0) > 0
            UPDATE Confirmations SET IsCanceled = 1 WHERE NN = @NNConfirm
        ELSE
            UPDATE Confirmations SET IsCanceled = 1 WHERE DocID = @DocID AND ReceiptDate IS NULL
        RETURN 0
    END
    RETURN -1
END
GO

INSERT INTO dbo.Param (ParamName, ParamValue, Comment) VALUES (N'UpdateBase', N'0', N'Last base update applied')
GO
