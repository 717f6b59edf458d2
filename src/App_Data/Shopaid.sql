-- The shop's database (PostgreSQL): the tables and the function that the bill formats read.
CREATE TABLE Store (
    StoreCode integer PRIMARY KEY,
    StoreName varchar(50) NOT NULL,
    DLNumber varchar(30) NOT NULL DEFAULT '',
    TINNumber varchar(30) NOT NULL DEFAULT '',
    LandLine varchar(20) NOT NULL DEFAULT ''
);

CREATE TABLE SaleInfo (
    StoreCode integer NOT NULL,
    BillDate date NOT NULL,
    BillSeries varchar(5) NOT NULL,
    BillNumber integer NOT NULL,
    TransID integer NOT NULL,
    BillTime varchar(10),
    CustomerCode varchar(10),
    CustomerName varchar(50),
    DoctorName varchar(50),
    Age integer,
    Gender varchar(10),
    TotalVAT numeric(12, 2),
    GrossAmount numeric(12, 2),
    DiscountAmount numeric(12, 2),
    BillAmount numeric(12, 2),
    PRIMARY KEY (StoreCode, BillDate, BillSeries, BillNumber)
);

CREATE TABLE SaleDetail (
    StoreCode integer NOT NULL,
    BillDate date NOT NULL,
    BillSeries varchar(5) NOT NULL,
    BillNumber integer NOT NULL,
    SNo integer NOT NULL,
    ProductCode integer NOT NULL,
    ProductName varchar(50),
    ManufacturerCode varchar(10),
    ScheduleCode varchar(5),
    BatchDescription varchar(20),
    ExpiryDate date,
    MRP numeric(12, 2),
    Price numeric(12, 2),
    Quantity integer,
    Amount numeric(12, 2),
    PRIMARY KEY (StoreCode, BillDate, BillSeries, BillNumber, SNo)
);

CREATE TABLE Product4Store (
    StoreCode integer NOT NULL,
    ProductCode integer NOT NULL,
    SubLocation varchar(10),
    PRIMARY KEY (StoreCode, ProductCode)
);

CREATE TABLE OptionParameter (
    ParameterKey varchar(50) PRIMARY KEY,
    ParameterValue varchar(200)
);

-- A store's print settings: BillHeaderMessage1 to 3, BillItemHeader, BillItemFooter,
-- BillFooterMessage1 to 3, SignatureText, SignatureAlignment ("1" centred, "2" right) and
-- ForwardFeedLen.
CREATE TABLE Option4Store (
    StoreCode integer NOT NULL,
    ParameterKey varchar(50) NOT NULL,
    ParameterValue varchar(200),
    PRIMARY KEY (StoreCode, ParameterKey)
);

-- <StoreDetails><Store StoreName=… DLNumber=… TINNumber=… LandLine=…/></StoreDetails>, or NULL
-- when the store has no row.
CREATE FUNCTION ssp_GetStoreDetails4PrintOut(p_StoreCode integer) RETURNS text LANGUAGE sql AS $$
    SELECT '<StoreDetails>' || xmlelement(name "Store", xmlattributes(StoreName AS "StoreName",
        DLNumber AS "DLNumber", TINNumber AS "TINNumber", LandLine AS "LandLine")) || '</StoreDetails>'
    FROM Store WHERE StoreCode = p_StoreCode
$$;
