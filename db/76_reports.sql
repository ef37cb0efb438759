-- Reports (OBRIVIA.UI Report.cs, core flxSysReports): each report's definition for the reporting engine (sysReport.Layout, in
-- the reporting stand-in's XML form: <Report Title=".."><Parameter Name=".." Value=".." /><Field Name=".." Caption=".." /></Report>)
-- and its parameters (sysReportParam); SP_GetReportConfig; the Excel exports (Report.GetReportExcel: an object's data view,
-- Aux_ObjectsSilverlightMap; Report.GetExcelExport: a grid's rows by module, Rpt_ExcelExport, whose EntityType is Entity
-- (its own SQL), Collection (the collection's list) or else a collection report's SQL, Aux_ObjectsCollectionReports). Payments received (BrireZa Actuaciones.AddSeguimientoCobro):
-- the accounts' bills due (Clientes_Efectos), their CRM classification, the follow-up each payment makes (its columns
-- Pcrm_Cobro and Pcrm_ImporteCobrado: 89_followups.sql), and the payment's receipt (report crm_JustificanteCobro).

drop table if exists sysReportParam, sysReport, Aux_ObjectsSilverlightMap, Rpt_ExcelExport, Aux_ObjectsCollectionReports, Objetos_Seguimientos, Conf_Clientes_Efectos, Clientes_Efectos,
    Crm_Seguimiento_clasificacion_Claves cascade;

create table sysReport (
    ReportName text collate ci primary key,
    Description text,
    ReportTypeId text not null default '1',
    PreWhere int not null default 0,
    Layout text not null,
    LoadProcessName text
);

create table sysReportParam (
    ReportName text collate ci not null references sysReport on delete cascade,
    ParamName text not null,
    DataType text not null default 'string',
    DefaultValue text,
    ParamOrder int not null default 0,
    primary key (ReportName, ParamName)
);

-- A report's configuration (its description, whose {Column} markers the caller parses, and PreWhere); when an object is
-- given, only a report that the object offers (sysObjectReport).
create function SP_GetReportConfig(ReportName text, ObjectName text default null)
returns table (ReportName text, Description text, ReportTypeId text, PreWhere int) language sql as $$
    select r.ReportName, r.Description, r.ReportTypeId, r.PreWhere from sysReport r
    where r.ReportName = SP_GetReportConfig.ReportName and (SP_GetReportConfig.ObjectName is null or exists (select 1 from sysObjectReport o
        where o.ReportName = r.ReportName and o.ObjectName = SP_GetReportConfig.ObjectName))
$$;
create table Aux_ObjectsSilverlightMap (
    AuxCode text collate ci primary key,
    Description text,
    ExecProc text,
    Active int not null default 1
);

create table Rpt_ExcelExport (
    Id text collate ci primary key,
    Title text,
    EntityType text,
    ConnId text,
    SQLQuery text
);

create table Aux_ObjectsCollectionReports (
    Collection_Id text collate ci not null,
    Report_id text collate ci not null,
    Active int not null default 1,
    SQLQuery text,
    ConnId text,
    primary key (Collection_Id, Report_id)
);

create table Clientes_Efectos (
    IdDoc serial primary key,
    IdFactura int not null,
    IdEfecto int not null,
    IdCliente text not null,
    Importe numeric(18, 2),
    Vencimiento date
);

create table Conf_Clientes_Efectos (
    IdFactura int not null,
    IdEfecto int not null,
    Pcrm_IdClasificacion int,
    primary key (IdFactura, IdEfecto)
);

create table Crm_Seguimiento_clasificacion_Claves (
    IdClasificacion int primary key,
    Clave text,
    Descrip text
);

create table Objetos_Seguimientos (
    Objeto text not null,
    IdDocObjeto int not null,
    IdSeguimiento int not null
);

insert into Crm_Seguimiento_clasificacion_Claves (IdClasificacion, Clave, Descrip) values
    (1, 'COB', 'Cobro'), (2, null, 'Cobro parcial');

insert into sysReport (ReportName, Description, ReportTypeId, Layout) values
    ('crm_JustificanteCobro', 'Justificante de cobro', '1',
     '<Report Title="Justificante de cobro"><Field Name="IdSeguimiento" Caption="Actuación" /><Field Name="IdCliente" Caption="Cliente" />'
     || '<Field Name="Descrip" Caption="Concepto" /><Field Name="Pcrm_ImporteCobrado" Caption="Importe cobrado" /></Report>');

delete from sysObject where ObjectName in ('crm_ERP_CobroPdte', 'Aux_ObjectsSilverlightMap', 'Rpt_ExcelExport', 'Aux_ObjectsCollectionReports');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, IsCollection) values
    ('crm_ERP_CobroPdte', 'Clientes_Efectos', 'IdDoc', 'IdDoc', true);
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values
    ('Aux_ObjectsSilverlightMap', 'Aux_ObjectsSilverlightMap', 'AuxCode', 'ConfConnectionString'),
    ('Rpt_ExcelExport', 'Rpt_ExcelExport', 'Id', 'ConfConnectionString'),
    ('Aux_ObjectsCollectionReports', 'Aux_ObjectsCollectionReports', 'Collection_Id, Report_id', 'ConfConnectionString');

delete from sysProcess where ProcessName in ('crm_ERP_CobroPdte_Cobrar');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('crm_ERP_CobroPdte_Cobrar', 'BrireZa', 'BrireZa.Actuaciones', 'AddSeguimientoCobroCol');
