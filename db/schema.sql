-- DORVOLIO / renvaRio database: the tables and columns that the project's SQL reads and writes.
-- Run on an empty database. Batches are separated by GO.
CREATE TABLE Products (
    ProductID int IDENTITY(1,1) PRIMARY KEY,
    BarCode nvarchar(50) NULL,
    UserCode nvarchar(50) NULL,
    ProductName nvarchar(200) NULL,
    ProductName3 nvarchar(50) NULL,
    UnitPrice money NULL,
    UnitPrice2 money NULL,
    UnitPrice3 money NULL,
    UnitPrice4 money NULL,
    UnitPrice5 money NULL,
    Discount int NULL,
    UnitsInStock float NULL,
    QuantityPerUnit int NULL,
    QuantityPerUnit2nd int NULL,
    CategoryID int NULL,
    MarketingNO int NULL,
    Picture nvarchar(max) NULL,
    Image varbinary(max) NULL
);

CREATE TABLE Categories (
    CategoryID int IDENTITY(1,1) PRIMARY KEY,
    CategoryName nvarchar(100) NULL
);

CREATE TABLE Customers (
    CustomerID int IDENTITY(1,1) PRIMARY KEY,
    CompanyName nvarchar(200) NULL,
    Address nvarchar(200) NULL,
    PostalCode nvarchar(20) NULL,
    City nvarchar(100) NULL,
    Region nvarchar(50) NULL,
    field1 nvarchar(50) NULL,
    Country nvarchar(50) NULL,
    Phone nvarchar(50) NULL,
    TaxNumber nvarchar(50) NULL,
    TaxNumber2 nvarchar(50) NULL,
    TaxNumberAtt nvarchar(50) NULL,
    emailAtt nvarchar(100) NULL,
    VIPID nvarchar(50) NULL,
    PriceType int NULL,
    ConsumerOnOrder money NULL,
    LastPurchaseDate datetime NULL,
    Remark nvarchar(max) NULL,
    Picture varbinary(max) NULL
);

CREATE TABLE Config (
    EmployeeID int IDENTITY(1,1) PRIMARY KEY,
    UserID nvarchar(50) NOT NULL,
    Password nvarchar(50) NULL,
    EmployeeName nvarchar(100) NULL,
    Email nvarchar(100) NULL,
    Photo varbinary(max) NULL,
    Sale_Product_Customer bit NOT NULL DEFAULT 0,
    ReportHide bit NOT NULL DEFAULT 0
);

CREATE TABLE Orders (
    OrderID int IDENTITY(1,1) PRIMARY KEY,
    OrderDate datetime NULL,
    CustomerID int NULL,
    EmployeeID int NULL,
    AlbaranID nvarchar(50) NULL,
    FacturaID nvarchar(50) NULL,
    Status nvarchar(50) NULL,
    SubTotal money NOT NULL DEFAULT 0,
    Receivd money NOT NULL DEFAULT 0,
    PayMode nvarchar(50) NULL,
    Remark nvarchar(max) NULL,
    ShipAddress nvarchar(200) NULL,
    fjson nvarchar(max) NULL
);

CREATE TABLE [Order Details] (
    ID int IDENTITY(1,1) PRIMARY KEY,
    OrderID int NOT NULL,
    ProductID int NULL,
    BarCode nvarchar(50) NULL,
    ProductName nvarchar(200) NULL,
    UnitPrice money NOT NULL DEFAULT 0,
    Quantity float NOT NULL DEFAULT 0,
    Discount float NOT NULL DEFAULT 0,
    QuantityPerUnit int NOT NULL DEFAULT 1,
    PriceBase money NOT NULL DEFAULT 0,
    Tax float NOT NULL DEFAULT 0
);

CREATE TABLE TaskList (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Task nvarchar(200) NOT NULL,
    Code nvarchar(50) NULL
);

CREATE TABLE Settings (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(100) NOT NULL,
    TransString nvarchar(max) NULL
);

CREATE TABLE LogSale (
    ID int IDENTITY(1,1) PRIMARY KEY,
    LogDate datetime NULL,
    OrderID int NULL,
    EmployeeID int NULL,
    Action nvarchar(200) NULL,
    Quantity float NULL,
    BarCode nvarchar(50) NULL,
    Remark nvarchar(max) NULL
);
GO
-- Drops the Chinese (CJK unified ideograph) characters from a text.
CREATE FUNCTION dbo.fun_del_chinese (@text nvarchar(max))
RETURNS nvarchar(max)
AS
BEGIN
    DECLARE @pos int = PATINDEX(N'%[' + NCHAR(19968) + N'-' + NCHAR(40959) + N']%', @text COLLATE Chinese_PRC_BIN);
    WHILE @pos > 0
    BEGIN
        SET @text = STUFF(@text, @pos, 1, N'');
        SET @pos = PATINDEX(N'%[' + NCHAR(19968) + N'-' + NCHAR(40959) + N']%', @text COLLATE Chinese_PRC_BIN);
    END
    RETURN @text;
END
GO
