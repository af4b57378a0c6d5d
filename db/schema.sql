-- The tables that the cost import page reads and writes.
CREATE DATABASE IF NOT EXISTS pos CHARACTER SET utf8mb4;
USE pos;

CREATE TABLE IF NOT EXISTS materials (
    MaterialID INT AUTO_INCREMENT PRIMARY KEY,
    MaterialCode VARCHAR(50) NOT NULL UNIQUE,
    MaterialName VARCHAR(200) NOT NULL,
    UnitName VARCHAR(50) NOT NULL
);

CREATE TABLE IF NOT EXISTS products (
    ProductID INT AUTO_INCREMENT PRIMARY KEY,
    ProductCode VARCHAR(50) NOT NULL UNIQUE,
    ProductName VARCHAR(200) NOT NULL
);

-- One cost a material in each cost group.
CREATE TABLE IF NOT EXISTS materialcost (
    MaterialCostGroupID INT NOT NULL,
    MaterialID INT NOT NULL,
    Cost DECIMAL(18,4) NOT NULL,
    UpdateStaffID INT NOT NULL,
    UpdateDate DATETIME NOT NULL,
    PRIMARY KEY (MaterialCostGroupID, MaterialID)
);

-- One cost a product, month and year in each cost group; 0 and 0 for a cost without a month.
CREATE TABLE IF NOT EXISTS productcost (
    ProductCostGroupID INT NOT NULL,
    ProductID INT NOT NULL,
    CostMonth INT NOT NULL,
    CostYear INT NOT NULL,
    Cost DECIMAL(18,4) NOT NULL,
    UpdateStaffID INT NOT NULL,
    UpdateDate DATETIME NOT NULL,
    PRIMARY KEY (ProductCostGroupID, ProductID, CostMonth, CostYear)
);

CREATE USER IF NOT EXISTS 'pos'@'127.0.0.1' IDENTIFIED BY 'pos';
GRANT ALL ON pos.* TO 'pos'@'127.0.0.1';
