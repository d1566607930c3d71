-- Accounts of the core-banking stand-in (stubs/CoreBankingIntegrationLib), for PostgreSQL.
create table cbs_account (
    AccountNo varchar(30) primary key,
    AccountName varchar(100),
    Balance numeric(18,2) not null
);

create table cbs_transaction (
    TranID serial primary key,
    OrderNo bigint not null,
    Stage varchar(10) not null,
    AccountNo varchar(30) not null,
    Amount numeric(18,2) not null,
    UserID varchar(50),
    TranDate timestamp not null default now()
);
