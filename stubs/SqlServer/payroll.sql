-- Stand-in for the payroll database on SQL Server: its schemas, the tables the service reads and writes,
-- its procedures as PostgreSQL functions, and a little sample data. Loaded into PostgreSQL by stubs/SqlServer/start.
create schema gt;
create schema eor;
create schema sal;
create schema dbo;

-- T-SQL joins strings with +
create function public.concatenar(text, text) returns text language sql immutable as 'select $1 || $2';
create operator public.+ (leftarg = text, rightarg = text, function = public.concatenar);

create table gt.lis_log_interfase_sap (
    lis_codigo serial primary key,
    lis_codppl bigint,
    lis_fecha_traslado timestamp,
    lis_codigo_error varchar(50),
    lis_mensaje_error varchar(4000));

create table eor.cia_companias (cia_codigo int primary key, cia_descripcion varchar(100));
create table sal.tpl_tipo_planilla (tpl_codigo int primary key, tpl_codcia int references eor.cia_companias, tpl_descripcion varchar(100));
create table sal.ppl_periodos_planilla (
    ppl_codigo int primary key,
    ppl_codtpl int references sal.tpl_tipo_planilla,
    ppl_codigo_planilla varchar(20),
    ppl_estado varchar(20));

-- the accounts that exist in SAP
create table gt.cta_cuentas_sap (cta_codigo varchar(30) primary key, cta_nombre varchar(100));

-- a period's accounting entry, one row a line, with the columns Contabilizacion hands to SAP
create table gt.pol_poliza_sap (
    pol_linea serial primary key,
    pol_codppl bigint references sal.ppl_periodos_planilla,
    tipo_partida varchar(20),
    duedate timestamp, indicator varchar(10) default '', memo varchar(50) default '', projectcode varchar(20) default '',
    reference varchar(100) default '', reference2 varchar(100) default '', referencedate timestamp, series int default 0,
    stamptax int default 0, stornodate timestamp, taxdate timestamp, transactioncode varchar(10) default '',
    useautostorno int default 0, vatdate timestamp,
    lines_shortname varchar(30) default '', lines_accountcode varchar(30) default '', lines_basesum numeric(18, 2) default 0,
    lines_contraaccount varchar(30) default '', lines_costingcode varchar(10) default '', lines_costingcode2 varchar(10) default '',
    lines_costingcode3 varchar(10) default '', lines_costingcode4 varchar(10) default '', lines_costingcode5 varchar(10) default '',
    lines_credit numeric(18, 2) default 0, lines_debit numeric(18, 2) default 0, lines_fccurrency varchar(5) default '',
    lines_linememo varchar(50) default '', lines_projectcode varchar(20) default '', lines_reference1 varchar(100) default '',
    lines_reference2 varchar(100) default '', lines_systembaseamount numeric(18, 2) default 0, lines_taxdate timestamp,
    lines_taxgroup varchar(10) default '', lines_vatdate timestamp, lines_vatline int default 0);

-- a period's cheques, with the columns TrasladoCheques hands to SAP
create table gt.che_cheques_sap (
    che_codigo serial primary key,
    che_codppl bigint references sal.ppl_periodos_planilla,
    che_banco varchar(20), che_sucursal varchar(20), che_pagado boolean default false,
    acctcode varchar(30), accountname varchar(100), description varchar(100), sumpaid numeric(18, 2),
    cardcode varchar(30), accounttnum varchar(30), bankcode varchar(20), chechksum numeric(18, 2), countrycode varchar(3),
    duedate timestamp, cardname varchar(100), doccurrency varchar(5), docdate timestamp, localcurrency varchar(5),
    reference2 varchar(100), series int, taxdate timestamp, journalremarks varchar(100));

create function gt.sap_contabilizacion_consulta(p_codppl bigint)
returns table (tipo_partida varchar, cuenta varchar, descripcion varchar, debe numeric, haber numeric) language sql as $$
    select tipo_partida, lines_accountcode, lines_linememo, lines_debit, lines_credit
    from gt.pol_poliza_sap where pol_codppl = p_codppl order by pol_linea $$;

create function gt.sap_contabilizacion(p_codppl bigint) returns setof gt.pol_poliza_sap language sql as $$
    select * from gt.pol_poliza_sap where pol_codppl = p_codppl order by tipo_partida, pol_linea $$;

create function gt.sap_pagos_efectuados_consulta(p_codppl bigint) returns setof gt.che_cheques_sap language sql as $$
    select * from gt.che_cheques_sap where che_codppl = p_codppl order by che_codigo $$;

create function gt.sap_pagos_efectuados(p_codppl bigint, p_banco varchar, p_sucursal varchar) returns setof gt.che_cheques_sap language sql as $$
    select * from gt.che_cheques_sap
    where che_codppl = p_codppl and che_banco = p_banco and che_sucursal = p_sucursal and not che_pagado order by che_codigo $$;

create function dbo.sap_pagos_efectuados_pagados(p_codppl bigint) returns setof gt.che_cheques_sap language sql as $$
    update gt.che_cheques_sap set che_pagado = true where che_codppl = p_codppl and not che_pagado returning * $$;

create function gt.sap_rpt_validacion_cuentas_contables(p_codppl bigint)
returns table (cuenta varchar, nombre varchar) language plpgsql as $$
declare faltantes text;
begin
    select string_agg(distinct lines_accountcode, ', ') into faltantes from gt.pol_poliza_sap
    where pol_codppl = p_codppl and lines_accountcode not in (select cta_codigo from gt.cta_cuentas_sap);
    if faltantes is not null then
        raise exception 'Las cuentas contables % no existen en SAP', faltantes;
    end if;
    return query select distinct c.cta_codigo, c.cta_nombre
    from gt.pol_poliza_sap join gt.cta_cuentas_sap c on c.cta_codigo = lines_accountcode
    where pol_codppl = p_codppl order by 1;
end $$;

insert into eor.cia_companias values (1, 'Comercial Uno'), (2, 'Industrial Dos');
insert into sal.tpl_tipo_planilla values (1, 1, 'Quincenal'), (2, 1, 'Mensual'), (3, 2, 'Mensual');
insert into sal.ppl_periodos_planilla values
    (101, 1, '2026-11-Q2', 'Generado'), (102, 2, '2026-11', 'Autorizado'), (103, 1, '2026-11-Q1', 'Cerrado'),
    (201, 3, '2026-11', 'Generado');
insert into gt.cta_cuentas_sap values ('5101', 'Sueldos y salarios'), ('2101', 'Sueldos por pagar'), ('2105', 'IGSS por pagar');
insert into gt.pol_poliza_sap (pol_codppl, tipo_partida, duedate, referencedate, taxdate, memo, lines_accountcode, lines_linememo, lines_debit, lines_credit) values
    (101, 'PLANILLA', '2026-11-30', '2026-11-30', '2026-11-30', 'Planilla 2026-11-Q2', '5101', 'Sueldos', 1000, 0),
    (101, 'PLANILLA', '2026-11-30', '2026-11-30', '2026-11-30', 'Planilla 2026-11-Q2', '2101', 'Sueldos por pagar', 0, 952),
    (101, 'PLANILLA', '2026-11-30', '2026-11-30', '2026-11-30', 'Planilla 2026-11-Q2', '2105', 'IGSS laboral', 0, 48),
    (102, 'PLANILLA', '2026-11-30', '2026-11-30', '2026-11-30', 'Planilla 2026-11', '5101', 'Sueldos', 2000, 0),
    (102, 'PLANILLA', '2026-11-30', '2026-11-30', '2026-11-30', 'Planilla 2026-11', '2199', 'Sueldos por pagar', 0, 2000);
insert into gt.che_cheques_sap (che_codppl, che_banco, che_sucursal, acctcode, accountname, description, sumpaid, cardcode,
    accounttnum, bankcode, chechksum, countrycode, duedate, cardname, doccurrency, docdate, localcurrency, reference2, series, taxdate, journalremarks) values
    (101, 'BI', '01', '2101', 'Sueldos por pagar', 'Pago de planilla', 500, '1110', '0012345', 'BI', 500, 'GT', '2026-11-30', 'Ana Lopez', 'GTQ', '2026-11-30', 'GTQ', 'Cheque 1001', 0, '2026-11-30', 'Planilla 2026-11-Q2'),
    (101, 'BI', '01', '2101', 'Sueldos por pagar', 'Pago de planilla', 452, '1110', '0012345', 'BI', 452, 'GT', '2026-11-30', 'Luis Perez', 'GTQ', '2026-11-30', 'GTQ', 'Cheque 1002', 0, '2026-11-30', 'Planilla 2026-11-Q2');
