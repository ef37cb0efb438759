-- Seed rows of the CRM: its objects and processes, global parameters, fiscal years, the session row
-- and the employee that the administrator is (sysUser.Reference).

delete from sysObject where ObjectName in ('crm_Cliente', 'crm_Empleado', 'crm_Articulo', 'crm_Oportunidad', 'crm_Oportunidad_a_seguir', 'crm_Oferta', 'crm_Oferta_linea', 'crm_Oportunidad_Tipo', 'crm_Objetivo_Mes');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField) values
    ('crm_Cliente', 'Clientes_Datos', 'IdCliente', null),
    ('crm_Empleado', 'Empleados_Datos', 'IdEmpleado', 'IdEmpleado'),
    ('crm_Articulo', 'Articulos', 'IdArticulo', null),
    ('crm_Oportunidad', 'crm_Oportunidades', 'IdOportunidad', 'IdOportunidad'),
    ('crm_Oportunidad_a_seguir', 'crm_Oportunidades_a_Seguir', 'IdEmpleado,IdOportunidad', null),
    ('crm_Oferta', 'Ofertas_Cli_Cabecera', 'IdOferta,Revision', 'IdOferta'),
    ('crm_Oferta_linea', 'Ofertas_Cli_Lineas', 'IdLinea', 'IdLinea'),
    ('crm_Oportunidad_Tipo', 'crm_Oportunidades_Tipos', 'IdTipo', null),
    ('crm_Objetivo_Mes', 'crm_Objetivos_Meses_OpTipos', 'IdDoc', 'IdDoc');

delete from sysProcess where ProcessName in ('crm_oportunidad_avanza', 'crm_oportunidades_finalizar', 'crm_oportunidad_Seguir', 'CRM_Oportunidad_Generar_Oferta_DLL', 'crm_Oferta_CambiaEstado_Visar', 'crm_EmpleadoBaja');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('crm_oportunidad_avanza', 'BrireZa', 'BrireZa.Oportunidades', 'AvanzarOportunidad'),
    ('crm_oportunidades_finalizar', 'BrireZa', 'BrireZa.Oportunidades', 'FinalizarOportunidad'),
    ('crm_oportunidad_Seguir', 'BrireZa', 'BrireZa.Oportunidades', 'SeguirOportunidad'),
    ('CRM_Oportunidad_Generar_Oferta_DLL', 'BrireZa', 'BrireZa.Oportunidades', 'CrearOferta'),
    ('crm_Oferta_CambiaEstado_Visar', 'BrireZa', 'BrireZa.Oferta', 'CambiarEstadoOportunidad');
insert into sysProcess (ProcessName, ProcessType, ProcedureName) values ('crm_EmpleadoBaja', 1, 'crm_EmpleadoBaja');
insert into sysProcessParam (ProcessName, ParamName, PropertyOrder) values
    ('crm_EmpleadoBaja', 'IdEmpleado', 0), ('crm_EmpleadoBaja', 'IdMotivo', 1), ('crm_EmpleadoBaja', 'Fecha', 2);

insert into Parametros (Parametro, Valor) values
    ('CLIAUTONUM', 'OFF'),
    ('SERIE_PEDIDO', '0'),
    ('SERIE_PEDIDOxCLIENTE', '0'),
    ('OFERTAS_CONSIDERACIONES_DELEGACION', '0'),
    ('OFERTAS_CLI_DIASVALIDEZ', '30')
on conflict do nothing;

insert into conta_ejercicios (Ejercicio, FechaInicio, FechaFin)
select y, make_date(y, 1, 1), make_timestamp(y, 12, 31, 23, 59, 59) from generate_series(2000, 2099) y
on conflict do nothing;

insert into Moneda (IdMoneda, Descrip) values (1, 'Euro') on conflict do nothing;

insert into Empleados_Datos (IdEmpleado, Nombre, Apellidos) values (1, 'Admin', 'Admin') on conflict do nothing;
do $$ begin perform setval(pg_get_serial_sequence('Empleados_Datos', 'idempleado'), (select max(IdEmpleado) from Empleados_Datos)); end $$;
update sysUser set Reference = '1' where UserName = 'admin';

insert into Ahora_Sesion (IdEmpresa, IdDepartamento, IdDelegacion, IdEmpleado)
select 0, 0, 0, 1 where not exists (select 1 from Ahora_Sesion);

-- The opportunity's form (db/73_forms.sql): its title, properties, lists, defaults and dependencies, and its
-- form-logic process, which locks the client of an opportunity that exists and shows the reason of one won or lost.
update sysObject set Description = 'Opportunity {IdOportunidad}: {Descrip}', LoadProcessName = 'crm_oportunidad_form_load' where ObjectName = 'crm_Oportunidad';
insert into sysObjectProperty (ObjectName, PropertyName, DataType, PropertyOrder, Label, DefaultValue, ControlType, IsRequired, Locked, Hide, SQLSentence, ConnStringId) values
    ('crm_Oportunidad', 'IdOportunidad', 'System.Int32', 0, 'Id', null, 'textbox', false, true, false, null, null),
    ('crm_Oportunidad', 'IdCliente', 'System.String', 1, 'Client', null, 'dropdown', true, false, false, 'select IdCliente as Value, Cliente as Text from Clientes_Datos order by Cliente', 'DataConnectionString'),
    ('crm_Oportunidad', 'Descrip', 'System.String', 2, 'Description', null, 'textbox', true, false, false, null, null),
    ('crm_Oportunidad', 'IdEstado', 'System.Int32', 3, 'State', '0', 'dropdown', false, false, false, 'select 0 as Value, ''Open'' as Text union all select 1, ''Won'' union all select 2, ''Lost''', 'DataConnectionString'),
    ('crm_Oportunidad', 'MotivoEstado', 'System.String', 4, 'Reason', null, 'textarea', false, false, true, null, null),
    ('crm_Oportunidad', 'ImporteProbable', 'System.Decimal', 5, 'Probable amount', null, 'textbox', false, false, false, null, null),
    ('crm_Oportunidad', 'ImporteMejor', 'System.Decimal', 6, 'Best amount', null, 'textbox', false, false, false, null, null),
    ('crm_Oportunidad', 'FechaEstamadCierre', 'System.DateTime', 7, 'Estimated close', '@today', 'date', false, false, false, null, null),
    ('crm_Oportunidad', 'AssignadoaId', 'System.Int32', 8, 'Assigned to', '{Reference}', 'dropdown', false, false, false, 'select IdEmpleado as Value, Nombre as Text from Empleados_Datos', 'DataConnectionString');
-- Its files and images (OBRIVIA.UI's File, Image and Upload): a document under the application's uploads folder and a
-- photo under the images folder (setting ImagesPath), each in a folder of the opportunity.
insert into sysObjectProperty (ObjectName, PropertyName, DataType, PropertyOrder, Label, ControlType, DetachedFromDB, ExtensionId, RootPath, RootPathType) values
    ('crm_Oportunidad', 'Documento', 'System.String', 9, 'Document', 'file', true, 'DocumentExtensions', 'uploads/oportunidades/{IdOportunidad}', 'FisicalServer'),
    ('crm_Oportunidad', 'Foto', 'System.String', 10, 'Photo', 'image', true, 'ImageExtensions', 'oportunidades/{IdOportunidad}', 'virtualImagesPath');
insert into sysObjectPropertyDependency (ObjectName, PropertyName, DependantPropertyName, VisibleValues, RequiredValues, NotRequiredValues, SQLValue) values
    ('crm_Oportunidad', 'IdEstado', 'MotivoEstado', '1|2', '2', '0|1', null),
    ('crm_Oportunidad', 'ImporteProbable', 'ImporteMejor', null, null, null, 'select {ImporteProbable} * 1.2');
insert into sysProcess (ProcessName, ProcessType, ProcedureName, ProcessDescrip) values ('crm_oportunidad_form_load', 1, 'crm_oportunidad_form_load', 'Opportunity form')
on conflict (ProcessName) do update set ProcessType = excluded.ProcessType, ProcedureName = excluded.ProcedureName;
create or replace function crm_oportunidad_form_load(xml text, contextvars text)
returns table (PropertyName text, changeEnabled boolean, newEnabled boolean, changeVisibility boolean, newVisibility boolean) language sql as $$
    with form as (
        select (xpath('/xml/property[@name="IdOportunidad"]/@value', xml::xml))[1]::text as id,
               (xpath('/xml/property[@name="IdEstado"]/@value', xml::xml))[1]::text as state
    )
    select 'IdCliente', true, coalesce(id, '') = '', false, false from form
    union all
    select 'MotivoEstado', false, false, true, coalesce(state, '0') in ('1', '2') from form
$$;
-- When the client changes, an opportunity without a description takes the client's name.
-- A client is valid when it exists and is not blocked.
update sysObjectProperty set OnChangeProcessName = 'crm_oportunidad_cliente_change',
    SQLValidator = 'select count(*)::int from Clientes_Datos where IdCliente = ''{IdCliente}'' and not Bloqueado'
where ObjectName = 'crm_Oportunidad' and PropertyName = 'IdCliente';
insert into sysProcess (ProcessName, ProcessType, ProcedureName, ProcessDescrip) values ('crm_oportunidad_cliente_change', 1, 'crm_oportunidad_cliente_change', 'Opportunity client')
on conflict (ProcessName) do update set ProcessType = excluded.ProcessType, ProcedureName = excluded.ProcedureName;
create or replace function crm_oportunidad_cliente_change(xml text, contextvars text)
returns table (PropertyName text, changeValue boolean, newValue text) language sql as $$
    select 'Descrip', true, c.Cliente || ' opportunity' from Clientes_Datos c
    where c.IdCliente = (xpath('/xml/property[@name="IdCliente"]/@value', xml::xml))[1]::text
      and coalesce((xpath('/xml/property[@name="Descrip"]/@value', xml::xml))[1]::text, '') = ''
$$;
-- The opportunity's record modules, both on the caller's object and filter: its view (markers #object# and #where#,
-- showing who else views the record) and its form (markers @ref); and its own templates.
insert into sysModule (ModuleName, ObjectName, ObjectFilter, ToolbarId, ModuleViewers) values
    ('crm_OportunidadFicha', '#object#', '#where#', null, true), ('crm_OportunidadEdicion', '@ref', '@ref', 'crm_OportunidadEdicion', false)
on conflict (ModuleName) do nothing;
insert into sysToolbarButton (ToolbarId, ButtonName, TypeId, Text, ProcessName) values ('crm_OportunidadEdicion', 'seguir', 'process', 'Follow {Descrip}', 'crm_oportunidad_Seguir')
on conflict do nothing;
insert into sysObjectTemplate (ObjectName, TemplateId, Mode, IsDefault, Description, TemplateType, Header, Body, Footer) values
    ('crm_Oportunidad', 'compact', 'eo', false, 'Compact', 'FORM', '', '{{FY_FIELDS}}', ''),
    ('crm_Oportunidad', 'card', 'view', true, 'Card', 'VIEW', '<h2>{{FY_TITLE}}</h2>', '{{FY_FIELDS}}', '');
-- The opportunities' search by state and client; the clients' list shows those with opportunities in the state chosen.
insert into flxFilter_Searches values ('91000000-0000-4000-8000-000000000001', 'By state and client', 'crm_Oportunidad', null) on conflict do nothing;
insert into flxFilter_SearchProperties (SearchId, ObjectName, PropertyName, Operator, PropertyOrder, Type) values
    ('91000000-0000-4000-8000-000000000001', 'crm_Oportunidad', 'IdEstado', '=', 1, 'dropdown'),
    ('91000000-0000-4000-8000-000000000001', 'crm_Oportunidad', 'IdCliente', '=', 2, 'dropdown')
on conflict do nothing;
insert into flxFilter_SearchDependencies (SearchId, PropertyName, DependantPropertyName, SQLComboFilter) values
    ('91000000-0000-4000-8000-000000000001', 'IdEstado', 'IdCliente', 'IdCliente in (select IdCliente from crm_Oportunidades where IdEstado = {IdEstado})');
-- The parameters form of an employee's leave: the employee (the user's own by default), the reason and the date.
update sysProcess set ProcessDescrip = 'Employee leaves', RunButtonText = 'Register' where ProcessName = 'crm_EmpleadoBaja';
update sysProcessParam set Label = 'Employee', ControlType = 'dropdown', DefaultValue = '{Reference}', IsRequired = true,
    SQLSentence = 'select IdEmpleado as Value, Nombre as Text from Empleados_Datos', ConnStringId = 'DataConnectionString'
where ProcessName = 'crm_EmpleadoBaja' and ParamName = 'IdEmpleado';
update sysProcessParam set Label = 'Reason', IsRequired = true where ProcessName = 'crm_EmpleadoBaja' and ParamName = 'IdMotivo';
update sysProcessParam set Label = 'Date', ControlType = 'date', DefaultValue = '@today' where ProcessName = 'crm_EmpleadoBaja' and ParamName = 'Fecha';
