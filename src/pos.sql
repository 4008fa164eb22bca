create table po_h (
    rno integer primary key,
    OrderNo varchar, OrderType varchar, OrderDate datetime, ShipDate datetime, ShipTime varchar,
    Status varchar, CustName varchar, Addr varchar, TEL1 varchar, TEL2 varchar,
    ShipCustName varchar, ShipAddr varchar, ShipTEL1 varchar, ShipTEL2 varchar, ShipTerm varchar,
    UBNo varchar, INVType varchar, INVMark varchar, INVCustName varchar, VIPNo varchar,
    AreaCode varchar, ClearMark varchar, PayType varchar, POSID varchar, StoreID varchar,
    SourceID varchar, UserID varchar, UpdUserID varchar, Remark varchar,
    Amt numeric, Discount numeric, MiscAmt numeric, PayedAmt numeric,
    filedate datetime, upddate datetime);
create table po_i (
    rno integer primary key,
    OrderNo varchar, OrderType varchar, OrderDate datetime, ShipDate datetime, ShipTime varchar,
    ListNo integer, TypeNo integer, TypeName varchar, ItemCode varchar, ItemName varchar,
    ItemType varchar, KPType varchar, PriceType varchar, PriceCap varchar,
    Price numeric, Qty numeric, Amt numeric, Remark varchar, DelMark varchar,
    AreaCode varchar, PayType varchar, POSID varchar, StoreID varchar, SourceID varchar,
    UserID varchar, UpdUserID varchar,
    filedate datetime, upddate datetime);
create table menutype (
    rno integer primary key,
    TypeNo integer, TypeName varchar, Price1Cap varchar, Price2Cap varchar, Price3Cap varchar,
    Remark varchar, filedate datetime, upddate datetime);
create table menuitem (
    rno integer primary key,
    TypeNo integer, ItemNo integer, ItemName varchar, ItemType varchar,
    Price1 numeric, Price2 numeric, Price3 numeric, KPType varchar, CtrlFlag varchar,
    ItemCode varchar, ImgFile varchar, Remark varchar, AvailTime varchar, OpenCode varchar,
    filedate datetime, upddate datetime);
create table xxcode (
    rno integer primary key,
    CodeType varchar, Code varchar, Dscp varchar, ProgCode varchar, Remark varchar,
    filedate datetime, upddate datetime);
create table xxparam (
    rno integer primary key,
    ParamID varchar, ParamValue varchar, filedate datetime, upddate datetime);
create table xxno (
    rno integer primary key,
    NoCode varchar, NoBy varchar, NoNext integer, filedate datetime, upddate datetime);
create table xxaplog (
    rno integer primary key,
    UserID varchar, LoginWS varchar, ProgID varchar, ActionID varchar, LogMsg varchar,
    Remark varchar, filedate datetime);
