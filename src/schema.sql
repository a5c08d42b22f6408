-- The tables that QAccess.UserAccess reads and writes, in MySQL dialect. The server runs with
-- lower_case_table_names=1, because the SQL spells one table both users and Users.

CREATE TABLE users (
    userID INT PRIMARY KEY,
    usercd VARCHAR(30) NOT NULL UNIQUE,
    usernm VARCHAR(100),
    brCode VARCHAR(30),
    pswrd VARCHAR(100),
    roleID INT,
    departmentCode VARCHAR(30)
);

CREATE TABLE roles (
    roleID INT PRIMARY KEY
);

CREATE TABLE roleaccess (
    roleID INT NOT NULL,
    moduleID INT NOT NULL,
    AccessType VARCHAR(20)
);

-- An approval template: conds 'N' always needs approval, 'Y' only when an apptemp4 condition holds.
CREATE TABLE appTemplate (
    wtmCode INT PRIMARY KEY,
    conds CHAR(1) NOT NULL,
    isactive TINYINT NOT NULL DEFAULT 1
);

-- The users whose documents follow the template.
CREATE TABLE apptemp1 (
    wtmCode INT NOT NULL,
    userID INT NOT NULL
);

-- The template's stages, in SortID order.
CREATE TABLE apptemp2 (
    wtmCode INT NOT NULL,
    wstCode INT NOT NULL,
    SortID INT NOT NULL
);

-- The modules (transType) that the template covers.
CREATE TABLE apptemp3 (
    wtmCode INT NOT NULL,
    transType INT NOT NULL
);

-- The template's conditions. opValue holds its number from the 5th character on.
CREATE TABLE apptemp4 (
    wtmCode INT NOT NULL,
    CondId INT NOT NULL,
    opCode INT NOT NULL,
    opValue VARCHAR(30)
);

CREATE TABLE appstage (
    wstCode INT PRIMARY KEY,
    MaxReqr INT NOT NULL DEFAULT 1,
    MaxRejReqr INT NOT NULL DEFAULT 1
);

-- The approvers of a stage.
CREATE TABLE appstagel (
    wstCode INT NOT NULL,
    userID INT NOT NULL
);

-- One row for each approver that a document was sent to.
CREATE TABLE appstatus (
    WddCode INT AUTO_INCREMENT PRIMARY KEY,
    WtmCode INT,
    fromuserID INT,
    transNo VARCHAR(30),
    ObjType INT,
    DocDate DATE,
    CurrStep INT,
    Status CHAR(1),
    Remarks TEXT,
    toUserID INT,
    dtAdded DATETIME,
    MaxReqr INT,
    MaxRejReqr INT
);

CREATE TABLE AlertNotification (
    AlertType CHAR(1),
    Priority CHAR(1),
    Subject VARCHAR(200),
    UserText TEXT,
    fromUsercd VARCHAR(30),
    dtAdded DATETIME,
    isOpened TINYINT,
    toUserCd VARCHAR(30),
    isActive TINYINT,
    fromModuleID INT,
    transNo VARCHAR(30),
    WddCode INT
);

-- Each module's document header table.
CREATE TABLE menu (
    menuID INT PRIMARY KEY,
    tableHeader VARCHAR(64)
);

CREATE TABLE salesorder (
    transNo VARCHAR(30),
    draftNo VARCHAR(30),
    documentDate DATE,
    totalBeforeDiscount DECIMAL(18, 2),
    approvalStat INT,
    noOfStages INT,
    currentStage INT,
    IsPrinted TINYINT,
    printedByUser VARCHAR(30),
    dtPrinted DATETIME
);

CREATE TABLE salesorderl (
    transNo VARCHAR(30) NOT NULL,
    usercd VARCHAR(30),
    discount DECIMAL(9, 2)
);
