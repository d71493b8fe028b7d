-- The Shop database, in T-SQL as written for SQL Server. Product has a column of every type that
-- TableToNetClass maps, one named like its table and an nvarchar one, whose type id sysname shares.
-- Customer has the procedures that the class made for it calls.
CREATE TABLE dbo.Customer (
    CustomerId int NOT NULL PRIMARY KEY,
    Name varchar(40) NOT NULL,
    Email varchar(100) NULL
);

CREATE TABLE dbo.Product (
    Product int NOT NULL PRIMARY KEY,
    Name varchar(50) NOT NULL,
    Description varchar(max) NULL,
    Details text NULL,
    InStock bit NOT NULL,
    Added datetime NULL,
    Updated smalldatetime NULL,
    Weight numeric(10, 2) NULL,
    Discount decimal NULL,
    Price money NULL,
    Code uniqueidentifier NULL,
    Maker nvarchar(40) NULL
);

INSERT INTO dbo.Customer (CustomerId, Name, Email) VALUES (1, N'Ada', N'ada@example.com');
INSERT INTO dbo.Product (Product, Name, InStock, Price) VALUES (1, N'Lamp', 1, 19.90);
GO

CREATE PROCEDURE dbo.CustomerInsert @CustomerId int, @Name varchar(40), @Email varchar(100)
AS
INSERT INTO dbo.Customer (CustomerId, Name, Email) VALUES (@CustomerId, @Name, @Email);
GO

CREATE PROCEDURE dbo.CustomerSelect
AS
SELECT CustomerId, Name, Email FROM dbo.Customer;
GO
