-- The Shop database, in T-SQL as written for SQL Server. Product has a column of every type that
-- TableToNetClass maps, and one named like its table.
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
    Code uniqueidentifier NULL
);

INSERT INTO dbo.Customer (CustomerId, Name, Email) VALUES (1, N'Ada', N'ada@example.com');
INSERT INTO dbo.Product (Product, Name, InStock, Price) VALUES (1, N'Lamp', 1, 19.90);
