-- A few materials and products to try the page with.
USE pos;
INSERT IGNORE INTO materials (MaterialCode, MaterialName, UnitName) VALUES
    ('M001', 'Sugar', 'kg'),
    ('M002', 'Milk', 'litre'),
    ('M003', 'Coffee beans', 'kg'),
    ('M004', 'Paper cup', 'piece');
INSERT IGNORE INTO products (ProductCode, ProductName) VALUES
    ('P001', 'Espresso'),
    ('P002', 'Latte'),
    ('P003', 'Iced tea');
