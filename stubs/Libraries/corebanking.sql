-- Tables of the core-banking stand-in (stubs/Libraries/CoreBankingIntegration.vb): the bank's side.
create schema if not exists corebanking;
create table corebanking.accounts (
    customerid varchar(20),
    accountno varchar(30) primary key,
    availablebalance numeric(18,2) not null default 0
);
create table corebanking.holds (
    holdrefno varchar(30) primary key,
    product varchar(10),
    orderno numeric(18,0),
    accountno varchar(30),
    amount numeric(18,2)
);
