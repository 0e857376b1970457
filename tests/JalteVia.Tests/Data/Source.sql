-- A customer's own database: three rows a table, all dated today.
create table Car (CarCode varchar(10), CarNumber varchar(20), CarEmp varchar(20), DriverName varchar(20));
insert into Car values ('1', '서울12가3456', '본사', '홍길동'), ('2', '경기34나5678', null, '김철수'), ('3', '인천56다7890', '협력', '이영희');

create table Plan (PlanDate varchar(10), PlanNo int, OrderNo varchar(10), ShipDate varchar(10),
    CustCode varchar(10), CustName varchar(40), SiteCode varchar(10), SiteName varchar(40),
    ItemCode varchar(10), ItemName varchar(40), PlanRuve float, ShipRuve float,
    StartTime varchar(8), LastTime varchar(8), CarCount int, EndClass varchar(4));
insert into Plan select date_format(curdate(), '%Y-%m-%d'), n, concat('O', n), date_format(curdate(), '%Y-%m-%d'),
    'K1', '(주)대한건설', 'S1', '현장A', 'I1', '25-21-150', 120.5, 60.1, '08:30', '17:00', 12, 'N'
    from (select 1 n union select 2 union select 3) k;

create table Invoice (InvoiceDate varchar(10), InvoiceNo int, PlanNo int, OrderNo varchar(10),
    SendTime varchar(8), ArriveTime varchar(8), CustCode varchar(10), CustName varchar(40),
    SiteCode varchar(10), SiteName varchar(40), ItemCode varchar(10), ItemName varchar(40),
    CarCode varchar(10), PrevCarCode varchar(10), CarCount int,
    ShipRuve float, RealRuve float, PlantRuve float, TotalRuve float, PlantNo varchar(4));
insert into Invoice select date_format(curdate(), '%Y%m%d'), n, 1, 'O1', '09:10', '09:50', 'K1', '(주)대한건설',
    'S1', '현장A', 'I1', '25-21-150', '1', '2', n, 6, 5.9, 6, 6.1 * n, '1'
    from (select 1 n union select 2 union select 3) k;

create table Batcher (DateX varchar(8), Hogi varchar(4), TimeX varchar(8), BNo varchar(8), SNo varchar(8),
    TypeX varchar(8), CNo varchar(8), M3 double, pG1 double, pG2 double, pS1 double, pS2 double,
    G1 int, G2 int, G3 int, S1 int, S2 int, S3 int, C1 double, C2 double, C3 double,
    W1 double, W2 double, W3 double, A1 double, A2 double, A3 double, A4 double, A5 double, A6 double, A7 double);
insert into Batcher select date_format(curdate(), '%Y%m%d'), '1', n, 'B1', 'S1', 'T', 'C1', 1.5, 10.25, 0, 0, 0,
    1, 2, 3, 4, 5, 6, 1.1, 2.2, 3.3, 4.4, 5.5, 6.6, 0.1, 0.2, 0.3, 0.4, 0.5, 0.6, 0.7
    from (select 1 n union select 2 union select 3) k;
