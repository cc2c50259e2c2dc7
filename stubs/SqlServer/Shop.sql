-- The stand-in's example database, Shop (the name of this file).
CREATE TABLE dbo.Customers (
    Id int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(50) NOT NULL,
    [Contact Email] varchar(100) NULL,
    Active bit NOT NULL,
    Joined datetime NULL,
    Token uniqueidentifier NULL,
    Photo varbinary(16) NULL,
    Balance decimal(10,2) NULL
);
CREATE TABLE dbo.Employees (
    Id int PRIMARY KEY,
    Name nvarchar(50) NOT NULL,
    ManagerId int NULL,
    FOREIGN KEY (ManagerId) REFERENCES dbo.Employees(Id)
);
CREATE TABLE dbo.Orders (
    OrderId int IDENTITY(1,1) PRIMARY KEY,
    CustomerId int NOT NULL,
    EmployeeId int NULL,
    Total decimal(10,2) NOT NULL,
    FOREIGN KEY (CustomerId) REFERENCES dbo.Customers(Id),
    FOREIGN KEY (EmployeeId) REFERENCES dbo.Employees(Id)
);
CREATE VIEW dbo.CustomerOrders AS
    SELECT c.Name AS Customer, o.Total FROM dbo.Customers c JOIN dbo.Orders o ON o.CustomerId = c.Id;

INSERT INTO dbo.Customers VALUES (1, 'Ana Lima', 'ana@example.com', 1, '2024-01-15 10:30:00', '6f9619ff-8b86-d011-b42d-00c04fc964ff', X'0102FF', 1250.5);
INSERT INTO dbo.Customers VALUES (2, 'Sean O''Brien', NULL, 0, NULL, NULL, NULL, NULL);
INSERT INTO dbo.Employees VALUES (1, 'Rita Boss', NULL);
INSERT INTO dbo.Employees VALUES (2, 'Paulo Clerk', 1);
INSERT INTO dbo.Orders VALUES (10, 1, 2, 99.9);
INSERT INTO dbo.Orders VALUES (11, 2, NULL, 15);
