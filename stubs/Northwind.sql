CREATE TABLE Customers (ContactName nvarchar(30), City nvarchar(15), Fax nvarchar(24));
INSERT INTO Customers VALUES ('Ada Brook', 'Leeds', NULL), ('Ben Carter', 'Oslo', '555-0101'), ('Cleo Dunn', 'Lyon', NULL),
  ('Dev Ellis', 'Porto', NULL), ('Eva Fink', 'Graz', NULL), ('Finn Gale', 'Cork', NULL), ('Gus Hart', 'Turin', NULL);
CREATE TABLE [Order Details] (OrderID int, UnitPrice money);
INSERT INTO [Order Details] VALUES (1, 14), (1, 9.8), (2, 42.4), (3, 7.75), (3, 99.5), (4, 18), (5, 2.5);
CREATE TABLE Region (RegionID int, RegionDescription nvarchar(50));
INSERT INTO Region VALUES (1, 'Eastern'), (2, 'Western'), (5, 'Unknown');
CREATE TABLE Employees (LastName nvarchar(20), FirstName nvarchar(10), Region nvarchar(15));
INSERT INTO Employees VALUES ('Irwin', 'Jo', 'WA'), ('Kemp', 'Lia', NULL), ('Moss', 'Ned', 'WA');
