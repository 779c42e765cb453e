-- Tables and procedures of the SIP processor, for PostgreSQL behind the SQL Server stand-in.
-- Procedures are PL/pgSQL functions in schema dbo, called with the program's parameter names.
create schema if not exists dbo;
set search_path = dbo;

create table tblparameter (paracode varchar(100), companycode varchar(20), paravalue varchar(100));
insert into tblparameter values
    ('FAW_IXNERIACoreBankingIntegration_Order_0032', 'DEVFA', '0'),
    ('FAW_Order_ShowHardWarning_0026', 'DEVFA', '0');

create table hdr_client (client_code numeric(18,0) primary key, head_clientcode numeric(18,0));
create table dtl_clientindividual (clientcode numeric(18,0) primary key, jh1clientcode numeric(18,0), jh2clientcode numeric(18,0), jh3clientcode numeric(18,0));
create table tblclientcrr (clientcode numeric(18,0), agreedprofile numeric(5,0), crrexpirydate timestamp);
create table hdr_clientproddef (clientcode varchar(20), pmsclient char(1));
create table tblproductadditionaldetails (productclass varchar(10), productcode numeric(18,0), agreedproductriskrating numeric(5,0),
    witheffectdate timestamp, nextreviewdate timestamp, approvestatus int);
create table hdr_mutualfund (mffundcode numeric(18,0) primary key, multipleof numeric(18,2), minapplamt numeric(18,2));
create table schemedata (mf_schcode numeric(18,0) primary key, mffundcode numeric(18,0));
create table dtl_omtsetup (source varchar(2), wef timestamp, ordervalueof numeric(18,2), omtauthorization boolean,
    omtrequiredforleverage boolean, leverageauthorization boolean, orderauthorization boolean);

-- SIP calendar: an entry is due while status is 1 (2 executed, 4 rejected or failed).
create table tblsipcalender (id numeric(18,0) primary key, customerid varchar(20), sofbankaccountno varchar(30), sidate timestamp,
    netinvestmentamount numeric(18,2) not null default 0, charges numeric(18,2) not null default 0, accounttype varchar(1),
    status int not null default 1, orderref varchar(500), executedon timestamp, errordescription varchar(2000));
create table tblsipcalenderdetail (id serial primary key, sipcalenderid numeric(18,0), clientcode numeric(18,0), securitycode numeric(18,0),
    netratioamt numeric(18,2), netcharges numeric(18,2), accountcode varchar(30), omnibus varchar(1));
create table tblsipchargesledger (id serial primary key, sipcalenderid numeric(18,0), amount numeric(18,2), userid varchar(50), postedon timestamp);

create table hdr_mforder (orderno bigserial primary key, clientcode numeric(18,0), schemecode numeric(18,0), trandate timestamp,
    amount numeric(18,2), upfrontfees numeric(18,2), bankaccno varchar(30), status varchar(5), trantype varchar(2) default 'B',
    sipcalenderid numeric(18,0), omtremarks varchar(500), autogenorder int default 0, fk_systematiccode numeric(18,0),
    generatedon timestamp, generatedby varchar(20), platformid varchar(20), regrefid varchar(50), cancelreason varchar(2000), cancelledby varchar(50));
create table tblorderauthreq (assetclass varchar(5), orderno bigint, authtypeid int);
create table tblorderauthstatuslog (id serial primary key, assetclass varchar(5), orderno bigint, authtypeid int, authstatus varchar(2),
    authorizedby varchar(50), authremarks varchar(1000), loggedon timestamp default localtimestamp);

-- Debt orders; a good-till-date order is open while status is 'O' and cancelled as expired with 'X'.
create table hdr_debtorder (orderno bigint primary key, holdrefno varchar(30), gtddate timestamp, status varchar(2), cancelreason varchar(200));

-- Standing instructions: upload rows (status 0 new, 3 claimed, 1 made, 2 failed) and systematic rows.
create table tblorderupload (reference_no varchar(30), orderchannel varchar(20), clientcode numeric(18,0), schemecode numeric(18,0),
    amount numeric(18,2), bankaccno varchar(30), platform_id varchar(20), regrefid varchar(50), status int not null default 0, orderno bigint);
create table dtl_mforderSystematic (systematiccode numeric(18,0) primary key, status varchar(2), nextduedate timestamp,
    errordescription varchar(2000), orderno bigint, ordergenerated int default 0, retryattempts int);
create table tblsipalert (id serial primary key, systematiccode numeric(18,0), alerttype varchar(50), createdon timestamp);

create function ufn_getparavaluebyparacode(code varchar, company varchar) returns varchar language plpgsql as $$
begin
    return (select p.paravalue from dbo.tblparameter p where p.paracode = code and p.companycode = company);
end $$;

-- Mode S: the due calendar entries; mode D: the detail rows of entry SICalenderID.
create type sipmaster_row as (siphdrcalid numeric, customerid varchar, sofbankaccountno varchar, totalreceivableamount numeric,
    netinvestmentamount numeric, sidate timestamp, accounttype varchar, clientcode numeric, securitycode numeric,
    netratioamt numeric, netcharges numeric, accountcode varchar, omnibus varchar);
create function usp_select_sipmasterinformation(sidate timestamp, sicalenderid numeric, mode varchar) returns setof sipmaster_row language plpgsql as $$
begin
    if $3 = 'S' then
        return query select c.id, c.customerid, c.sofbankaccountno, c.netinvestmentamount + c.charges, c.netinvestmentamount, c.sidate, c.accounttype,
            null::numeric, null::numeric, null::numeric, null::numeric, null::varchar, null::varchar
            from dbo.tblsipcalender c where c.status = 1 and c.sidate::date <= coalesce($1::date, current_date) order by c.id;
    else
        return query select c.id, c.customerid, c.sofbankaccountno, null::numeric, null::numeric, c.sidate, c.accounttype,
            d.clientcode, d.securitycode, d.netratioamt, d.netcharges, d.accountcode, d.omnibus
            from dbo.tblsipcalenderdetail d join dbo.tblsipcalender c on c.id = d.sipcalenderid where c.id = $2 order by d.id;
    end if;
end $$;

create function usp_getcrrdetails(clientcode numeric) returns table (agreedprofile numeric, crrexpirydate timestamp) language plpgsql as $$
begin
    return query select r.agreedprofile::numeric, r.crrexpirydate from dbo.tblclientcrr r where r.clientcode = $1;
end $$;

create function usp_process_sip_data(mclientcode numeric, mschemecode numeric, mtrandate timestamp, mamount numeric, mupfrontfeesamt numeric,
    mbankaccno varchar, status varchar, sipcalenderid numeric) returns table (ordernumber bigint) language plpgsql as $$
begin
    insert into dbo.hdr_mforder as o (clientcode, schemecode, trandate, amount, upfrontfees, bankaccno, status, trantype, sipcalenderid)
        values ($1, $2, $3, $4, $5, $6, $7, 'B', $8) returning o.orderno into ordernumber;
    return next;
end $$;

create function usp_updateauthreqfororder(assetclass varchar, orderno bigint, authtypeid int) returns void language plpgsql as $$
begin
    insert into dbo.tblorderauthreq (assetclass, orderno, authtypeid) values ($1, $2, $3);
end $$;

create function usp_updateorderauthstatuslog(assetclass varchar, orderno bigint, authtypeid int, authstatus varchar, authorizedby varchar,
    authremarks varchar) returns void language plpgsql as $$
begin
    insert into dbo.tblorderauthstatuslog (assetclass, orderno, authtypeid, authstatus, authorizedby, authremarks) values ($1, $2, $3, $4, $5, $6);
end $$;

create function usp_ledgerpostingofsipcharges(sipcalendarid numeric, userid varchar) returns void language plpgsql as $$
begin
    insert into dbo.tblsipchargesledger (sipcalenderid, amount, userid, postedon)
        select c.id, c.charges, $2, localtimestamp from dbo.tblsipcalender c where c.id = $1;
end $$;

create function usp_update_sipcalender_status(statusid int, sipcalenderid numeric, errordescription varchar) returns void language plpgsql as $$
begin
    update dbo.tblsipcalender c set status = $1, errordescription = $3, executedon = localtimestamp where c.id = $2;
end $$;

create function usp_select_debt_gtd_transactions() returns table (orderno bigint, holdrefno varchar, gtddate timestamp, status varchar) language plpgsql as $$
begin
    return query select d.orderno, d.holdrefno, d.gtddate, d.status from dbo.hdr_debtorder d
        where d.status = 'O' and d.gtddate::date < current_date order by d.orderno;
end $$;

create function usp_update_debt_gtd_transactions(orderno bigint) returns void language plpgsql as $$
begin
    update dbo.hdr_debtorder d set status = 'X', cancelreason = 'GTD expired' where d.orderno = $1;
end $$;

create function usp_generatesiorderrequests() returns table (reference_no varchar, orderchannel varchar, platform_id varchar, regrefid varchar,
    clientcode numeric, schemecode numeric, amount numeric, bankaccno varchar) language plpgsql as $$
begin
    return query select u.reference_no, u.orderchannel, u.platform_id, u.regrefid, u.clientcode, u.schemecode, u.amount, u.bankaccno
        from dbo.tblorderupload u join dbo.dtl_mforderSystematic s on s.systematiccode = u.reference_no::numeric
        where u.status = 0 and u.orderchannel in ('CHANNEL_002', 'CHANNEL_003', 'CHANNEL_004') and s.nextduedate::date <= current_date
        order by u.reference_no;
end $$;

create function proc_sip_insufficientbankbalance_alert(systematiccode numeric) returns void language plpgsql as $$
begin
    insert into dbo.tblsipalert (systematiccode, alerttype, createdon) values ($1, 'Insufficient bank balance', localtimestamp);
end $$;

-- Type P cancels a purchase (B), R a redemption (S).
create function sp_cancel_order(type varchar, orderno bigint, cancelreason varchar, user_name varchar) returns void language plpgsql as $$
begin
    update dbo.hdr_mforder o set status = 'C', cancelreason = $3, cancelledby = $4
        where o.orderno = $2 and o.trantype = case $1 when 'P' then 'B' when 'R' then 'S' else $1 end;
end $$;
