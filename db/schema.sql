-- AlsaNix database, for PostgreSQL. The program reaches it through stubs/SqlServerStub, which turns
-- a call such as "usp_get_systematicorders" or "usp_update_mforder_portal @status='A',..." into
-- "select * from usp_update_mforder_portal(status => 'A', ...)".
create schema dbo;

-- Systematic (SIP) orders; Status P is pending, A accepted, C short of money, N not debited.
create table hdr_mforder (
    OrderNo serial primary key,
    OrderDate timestamp not null default now(),
    SystematicDate date not null default current_date,
    SystematicAmount numeric(18,2) not null,
    BankMainName varchar(100),
    bankaccountno varchar(30),
    dividend varchar(10),
    SchemeCode varchar(20),
    ClientCode varchar(20),
    Backofficecode varchar(20),
    EnteredBy varchar(50),
    SystematicCode int not null default 0,
    ClientUCC varchar(20),
    PMSClient varchar(1),
    CheckClientCash int not null default 0,
    sipstpswp varchar(1),
    lname varchar(100),
    Productcode varchar(20),
    Status varchar(1) not null default 'P',
    ResponseCode varchar(10)
);

-- Request (R) and response (P) packets exchanged with the bank for each order.
create table hdr_mforder_PacketDetail (
    PacketID serial primary key,
    OrderNo int not null,
    OrderDate timestamp not null,
    Transactiontype varchar(5),
    PacketType varchar(1) not null,
    PacketDetail text,
    ApplicationType varchar(50),
    Source varchar(10)
);

create table mst_parameter (
    ParaCode varchar(100) not null,
    CompanyCode varchar(20) not null,
    ParaValue varchar(100),
    primary key (ParaCode, CompanyCode)
);

-- 13 sends orders through the core-banking library; any other value through the bank switch.
insert into mst_parameter values ('FAW_MWICoreBankingIntegration_Order_0032', 'DEVFA', '0');

-- The pending orders whose systematic date has come.
create function usp_get_systematicorders() returns setof hdr_mforder language sql as $$
    select * from hdr_mforder where Status = 'P' and SystematicDate <= current_date order by OrderNo
$$;

create function uspInsertMFOrderPacketDetail(OrderNo int, OrderDate timestamp, Transactiontype varchar, PacketType varchar,
    PacketDetail text, ApplicationType varchar, Source varchar) returns void language sql as $$
    insert into hdr_mforder_PacketDetail (OrderNo, OrderDate, Transactiontype, PacketType, PacketDetail, ApplicationType, Source)
    values ($1, $2, $3, $4, $5, $6, $7)
$$;

create function usp_update_mforder_portal(status varchar, responsecode varchar, orderno int) returns void language sql as $$
    update hdr_mforder set Status = $1, ResponseCode = $2 where hdr_mforder.OrderNo = $3
$$;

create function dbo.ufn_GetParaValueByParaCode(ParaCode varchar, CompanyCode varchar) returns varchar language sql as $$
    select ParaValue from mst_parameter where mst_parameter.ParaCode = $1 and mst_parameter.CompanyCode = $2
$$;
