CREATE TABLE Products (Id INTEGER PRIMARY KEY, Name TEXT, Quantity INTEGER, Price DECIMAL, Added DATETIME, InStock BOOLEAN, Featured BOOLEAN);
INSERT INTO Products VALUES (1, 'Apple', 40, 0.50, '2024-01-10 08:00:00', 1, 0);
INSERT INTO Products VALUES (2, 'Baker''s bread', 12, 2.75, '2024-01-15 17:30:00', 1, 1);
INSERT INTO Products VALUES (3, 'Cherry jam', 5, 4.20, '2024-01-16 09:15:00', 0, 1);
INSERT INTO Products VALUES (4, 'Bread knife', 2, 15.00, '2024-02-01 12:00:00', 0, 0);
