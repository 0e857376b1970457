-- The Valrorio target tables that JalteVia fills: the columns its steps select, insert and update.
create table wCar (
    valrorioCustCode int, valrorioFactCode int,
    CarCode varchar(50), CarNumber varchar(50), CarEmp varchar(50), DriverName varchar(50),
    AppendDate datetime, EditDate datetime, DelCheck varchar(1));

create table wPlan (
    valrorioCustCode int, valrorioFactCode int,
    PlanDate varchar(20), PlanNo int, OrderNo varchar(50), ShipDate varchar(20),
    CustCode varchar(50), CustName varchar(100), SiteCode varchar(50), SiteName varchar(100),
    ItemCode varchar(50), ItemName varchar(100), PlanRuve float(24),
    AppendDate datetime, EditDate datetime, DelCheck varchar(1));

create table wShipment (
    valrorioCustCode int, valrorioFactCode int,
    PlanDate varchar(20), PlanNo int, OrderNo varchar(50), ShipDate varchar(20),
    CustCode varchar(50), CustName varchar(100), SiteCode varchar(50), SiteName varchar(100),
    ItemCode varchar(50), ItemName varchar(100), PlanRuve float(24), ShipRuve float(24),
    StartTime varchar(20), LastTime varchar(20), CarCount int, EndClass varchar(50),
    AppendDate datetime, EditDate datetime, DelCheck varchar(1));

create table wInvoice (
    valrorioCustCode int, valrorioFactCode int,
    InvoiceDate varchar(20), InvoiceNo int, PlanNo int, OrderNo varchar(50),
    SendTime varchar(20), ArriveTime varchar(20),
    CustCode varchar(50), CustName varchar(100), SiteCode varchar(50), SiteName varchar(100),
    ItemCode varchar(50), ItemName varchar(100), CarCode varchar(50), PrevCarCode varchar(50),
    CarCount int, ShipRuve float(24), RealRuve float(24), PlantRuve float(24), TotalRuve float(24),
    PlantNo varchar(50),
    AppendDate datetime, EditDate datetime, DelCheck varchar(1));

create table wBatcher (
    valrorioCustCode int, valrorioFactCode int,
    DateX varchar(20), Hogi varchar(50), TimeX varchar(20),
    bNo varchar(50), sNo varchar(50), TypeX varchar(50), cNo varchar(50),
    M3 float(53), pG1 float(53), pG2 float(53), pS1 float(53), pS2 float(53),
    G1 int, G2 int, G3 int, S1 int, S2 int, S3 int,
    C1 float(53), C2 float(53), C3 float(53), W1 float(53), W2 float(53), W3 float(53),
    A1 float(53), A2 float(53), A3 float(53), A4 float(53), A5 float(53), A6 float(53), A7 float(53),
    AppendDate datetime, EditDate datetime, DelCheck varchar(1));
