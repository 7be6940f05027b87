-- The site database tables that clsPriceBook reads, with only the columns that its queries use.
-- Plain SQL that SQLite runs; dates are ISO text such as '2026-12-15 00:00:00', times of day HHmm integers.
CREATE TABLE tblConfigure (
    Configure_strName VARCHAR(50) PRIMARY KEY,
    Configure_strValue VARCHAR(255));

CREATE TABLE tblItem_Class (
    Class_strCode VARCHAR(10) PRIMARY KEY);

CREATE TABLE tblItem (
    Item_strItemId VARCHAR(20) PRIMARY KEY,
    Class_strCode VARCHAR(10) REFERENCES tblItem_Class (Class_strCode),
    Item_curRetailPrice DECIMAL(19, 4),
    Item_strStatus CHAR(1),
    Item_strAllowPOSSales CHAR(1),
    Item_strItemType CHAR(1));

CREATE TABLE tblPriceListHeader (
    PriceH_strCode VARCHAR(10) PRIMARY KEY,
    PriceH_strStatus CHAR(1),
    PriceH_dtmEffectiveFrom DATETIME,
    PriceH_dtmEffectiveTo DATETIME,
    PriceH_intStartTime SMALLINT,
    PriceH_intEndTime SMALLINT,
    PriceH_strSunday CHAR(1),
    PriceH_strMonday CHAR(1),
    PriceH_strTuesday CHAR(1),
    PriceH_strWednesday CHAR(1),
    PriceH_strThursday CHAR(1),
    PriceH_strFriday CHAR(1),
    PriceH_strSaturday CHAR(1));

CREATE TABLE tblPriceListDetails (
    PriceH_strCode VARCHAR(10) REFERENCES tblPriceListHeader (PriceH_strCode),
    Item_strItemId VARCHAR(20) REFERENCES tblItem (Item_strItemId),
    PriceD_curPrice DECIMAL(19, 4),
    PriceD_strStatus CHAR(1),
    PRIMARY KEY (PriceH_strCode, Item_strItemId));

CREATE TABLE tblPriceListLink (
    PriceH_strCode VARCHAR(10) REFERENCES tblPriceListHeader (PriceH_strCode),
    CinOperator_strCode VARCHAR(10),
    PRIMARY KEY (PriceH_strCode, CinOperator_strCode));

CREATE TABLE tblPromotionHeader (
    PromotionH_strCode VARCHAR(10) PRIMARY KEY,
    PromotionH_strStatus CHAR(1),
    PromotionH_strPromoType CHAR(1),
    PromotionH_strRequiresPromCode CHAR(1),
    PromotionH_strManualApplyOnly CHAR(1),
    PromotionH_dtmEffectiveFrom DATETIME,
    PromotionH_dtmEffectiveTo DATETIME,
    PromotionH_intStartTime SMALLINT,
    PromotionH_intEndTime SMALLINT,
    PromotionH_strSunday CHAR(1),
    PromotionH_strMonday CHAR(1),
    PromotionH_strTuesday CHAR(1),
    PromotionH_strWednesday CHAR(1),
    PromotionH_strThursday CHAR(1),
    PromotionH_strFriday CHAR(1),
    PromotionH_strSaturday CHAR(1));

CREATE TABLE tblPromotionDetails (
    PromotionH_strCode VARCHAR(10) REFERENCES tblPromotionHeader (PromotionH_strCode),
    Item_strItemId VARCHAR(20) REFERENCES tblItem (Item_strItemId),
    Class_strCode VARCHAR(10) REFERENCES tblItem_Class (Class_strCode),
    PromotionD_strStatus CHAR(1),
    PromotionD_curPrice DECIMAL(19, 4),
    PromotionD_curDiscount DECIMAL(19, 4),
    PromotionD_curPriceOff DECIMAL(19, 4),
    PromotionD_strRptCode VARCHAR(10),
    PromotionD_strStdDiscAllowed CHAR(1));

CREATE TABLE tblPromotionLink (
    PromotionH_strCode VARCHAR(10) REFERENCES tblPromotionHeader (PromotionH_strCode),
    CinOperator_strCode VARCHAR(10),
    PRIMARY KEY (PromotionH_strCode, CinOperator_strCode));
