-- Tables of POSPrepaidCardModule for MariaDB. Safe to load again over an existing database.

CREATE TABLE IF NOT EXISTS PrepaidCardInfo (
    CardID INT NOT NULL,
    ProductLevelID INT NOT NULL,
    CardNo VARCHAR(50) NOT NULL,
    CurrentUDID VARCHAR(50) NOT NULL DEFAULT '',
    CardStatus INT NOT NULL DEFAULT 1,
    CurrentAmount DECIMAL(18,2) NOT NULL DEFAULT 0,
    DepositAmount DECIMAL(18,2) NOT NULL DEFAULT 0,
    MemberID INT NOT NULL DEFAULT 0,
    ExpireDate DATE NULL,
    Deleted TINYINT NOT NULL DEFAULT 0,
    CreateDate DATETIME NULL,
    UpdateDate DATETIME NULL,
    CreateStaffID INT NOT NULL DEFAULT 0,
    UpdateStaffID INT NOT NULL DEFAULT 0,
    PRIMARY KEY (CardID, ProductLevelID),
    KEY CardNo (CardNo)
);

CREATE TABLE IF NOT EXISTS PrepaidCardHistoryFront (
    CardID INT NOT NULL,
    ProductLevelID INT NOT NULL,
    CardUDID VARCHAR(50) NOT NULL,
    Amount DECIMAL(18,2) NOT NULL DEFAULT 0,
    PreviousAmount DECIMAL(18,2) NOT NULL DEFAULT 0,
    PrepaidType INT NOT NULL,
    TransactionID INT NOT NULL DEFAULT 0,
    ComputerID INT NOT NULL DEFAULT 0,
    SessionID INT NOT NULL DEFAULT 0,
    SessionComputerID INT NOT NULL DEFAULT 0,
    PrepaidComment VARCHAR(255) NOT NULL DEFAULT '',
    StaffID INT NOT NULL DEFAULT 0,
    HistoryDateTime DATETIME NULL,
    InsertProductLevelID INT NOT NULL DEFAULT 0,
    InsertComputerID INT NOT NULL DEFAULT 0,
    KEY CardUDID (CardUDID)
);

CREATE TABLE IF NOT EXISTS PrepaidCard_AmountDetailFront (
    CardUDID VARCHAR(50) NOT NULL,
    CardID INT NOT NULL,
    ProductLevelID INT NOT NULL,
    Amount DECIMAL(18,2) NOT NULL DEFAULT 0,
    UsedAmount DECIMAL(18,2) NOT NULL DEFAULT 0,
    DepositAmount DECIMAL(18,2) NOT NULL DEFAULT 0,
    PrepaidComment VARCHAR(255) NOT NULL DEFAULT '',
    SaleDate DATE NULL,
    ReturnDate DATE NULL,
    InsertDate DATETIME NULL,
    UpdateDate DATETIME NULL,
    PRIMARY KEY (CardUDID)
);

-- Settled groups, moved here from the Front tables with every column.
CREATE TABLE IF NOT EXISTS PrepaidCardHistory LIKE PrepaidCardHistoryFront;
CREATE TABLE IF NOT EXISTS PrepaidCard_AmountDetail LIKE PrepaidCard_AmountDetailFront;
