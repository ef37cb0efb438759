-- Rows of the core's own tests (tests/ObjectsTests.cs, tests/ProcessTests.cs), loaded by scripts/test.sh.
drop table if exists sysTestItem;

create table sysTestItem (
    ItemId serial primary key,
    Name text,
    Quantity int
);

insert into sysObject (ObjectName, TableName, KeyFields, IdentityField) values ('sysTestItem', 'sysTestItem', 'ItemId', 'ItemId');
insert into sysObjectRight (ObjectName, RoleId, CanInsert) values ('sysTestItem', 2, true);

insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName, NextProcessName) values
    ('sysTestRename', 'OBRIVIA.Tests', 'OBRIVIA.Tests.TestProcesses', 'Rename', 'sysTestRenameByVal'),
    ('sysTestRenameByVal', 'OBRIVIA.Tests', 'OBRIVIA.Tests.TestProcesses', 'RenameByVal', null),
    ('sysTestFail', 'OBRIVIA.Tests', 'OBRIVIA.Tests.TestProcesses', 'Fail', null);
insert into sysProcess (ProcessName, ProcessType, ProcedureName) values ('sysTestCount', 1, 'systestitem_count');

insert into sysProcessParam (ProcessName, ParamName) values ('sysTestCount', 'Name');
create or replace function systestitem_count(name text) returns table ("Total" bigint) language sql as $$
    select count(*) from sysTestItem where sysTestItem.Name = systestitem_count.name
$$;

-- Jobs of tests/JobTests.cs (db/50_jobs.sql), every second: one renames item -1, one fails.
insert into sysTestItem (ItemId, Name) values (-1, 'job target');
insert into QUARTZ_SCHEDULER_JOBS (objidr, objgroup, objProcessName, objprocessparams, objObjectName, objObjectWhere, objUser, objcronexpression) values
    ('testRename', 'tests', 'sysTestRename', '[{"param": "Name", "value": "scheduled"}]', 'sysTestItem', 'ItemId = -1', 'admin', '* * * * * ?'),
    ('testFail', 'tests', 'sysTestFail', null, null, null, 'admin', '* * * * * ?');

-- Modules of tests/ModuleTests.cs (db/70_modules.sql).
insert into sysTestItem (ItemId, Name, Quantity) values (-2, 'pie a', 2), (-3, 'pie b', 3), (-4, 'pie c', 4);
insert into sysToolbarButton (ToolbarId, ButtonName, TypeId, Text, ProcessName) values ('testBar', 'rename', 'process', 'Rename {Name}', 'sysTestRename');
insert into sysModule (ModuleName, HTMLText, Header, Footer, CssText, ScriptText, ToolbarId) values
    ('testHtml', '<p>{UserName}: {Topic}</p>', '<h1>{Topic}</h1>', '', 'p {}', 'go()', 'testBar');
insert into sysModule (ModuleName, ObjectFilter, SQLSentence, JsonOptions) values
    ('testPie', 'ItemId in (-2, -3)', 'select Name, Quantity from sysTestItem order by ItemId desc', '{"type": "pie"}');
insert into sysModule (ModuleName, ObjectName, ObjectFilter, SQLSentence, ToolbarId) values
    ('testLine', 'sysTestItem', 'ItemId = {ItemId}', 'select Name, {Quantity} * 10 as Scaled from sysTestItem', 'testBar'),
    ('testMarkers', '#object#', '#where#', 'select Name from sysTestItem', null);
insert into sysModule (ModuleName, ObjectFilter, SQLSentence) values
    ('testFunnel', 'ItemId < -1', 'select Name as keyword, Quantity as value, ''red'' as backgroundColor from sysTestItem order by ItemId desc');
insert into sysModulePageFilter (ModuleName, PageName, Filter) values ('testMarkers', 'testPage', 'Quantity > 3');

-- The UI's test runner lists and runs this test assembly's own tests.
insert into sysTestDefinition (TestId, Title, AssemblyFile, SetCategory) values ('core', 'Core tests', 'OBRIVIA.Tests.exe', '');

-- Org chart and security of tests/UIModuleTests.cs (db/72_ui.sql): objects of two and three keys.
insert into sysModule (ModuleName, SQLSentence, HTMLText, Empty, ToolbarId) values
    ('testOrgChart', 'select Name from sysTestItem where ItemId between -4 and -2 order by ItemId desc', '<b>{Topic}</b>', 'none', 'testBar');
insert into sysObject (ObjectName, TableName, KeyFields) values ('sysTestPair', 'sysTestItem', 'ItemId, Name'), ('sysTestTriple', 'sysTestItem', 'ItemId, Name, Quantity');
insert into sysModule (ModuleName, ObjectName, ObjectFilter, HTMLText, Header, Footer) values
    ('testRelations', '#object#', '#where#', '$OBJTITLE @OBJSCNAME@ @OBJPRCNAME@ @REPORTNAME@ *ICONCLASS* _A_DATA_WHERE_ _PARENT_OB_ID_ _A_DATA_DEFAULTS_;', '<ul title="{Name}">', '</ul>');
insert into sysObjectRelation (ObjectName, RelationName, RelatedObject, Description, ParentFields, ChildFields) values ('sysTestItem', 'twins', 'sysTestItem', 'Twins', 'Name', 'Name');
insert into sysObjectProcess (ObjectName, ProcessName, MenuText, IconClass, TargetId, Defaults) values ('sysTestItem', 'sysTestRename', 'Rename', 'fa-pen', 'main', '{"Name": "x"}');
insert into sysObjectReport (ObjectName, ReportName, ReportDescrip, IconClass, ParamsTargetId) values ('sysTestItem', 'itemSheet', 'Sheet', 'fa-file', 'side');

-- Office sync of BrireZaUnitTest's OfficeTest.vb (db/80_office.sql): a contact and a follow-up that the tests queue for Office.
insert into Contactos (IdContacto, Nombre, Cargo, Ciudad, Pais, TelefonoTrabajo, E_Mail) values (-1, 'Ana Office', 'Buyer', 'Madrid', 'Spain', '910000000', 'ana@example.com');
insert into Seguimiento_Claves (Clave, Descrip) values ('VIS', 'Visit');
insert into Seguimiento (IdSeguimiento, Clave, Descrip, IdEmpleado, IdContacto, Fecha, Hora, TiempoReal, IdPrioridad) values (-1, 'VIS', 'Demo', 1, -1, '2030-01-15', '10:30', 45, 0);
-- Office and Google switched on, as BrireZaUnitTest's App.config has them: the saved settings are read again after MyCache.Clear.
update Settings set SettingValue = 'True' where SettingName in ('OfficeIntegration', 'GoogleIntegration');

-- Navigation and notices of tests/NavigationTests.cs (db/86_navigation.sql): the Desktop interface's trees.
insert into config_nodos (codigo_nodo, codigo_nodo_padre, orden, nombre, roleid) values
    ('desk', null, 0, 'Desktop', null), ('bar', null, 0, 'Bar', null), ('sales', 'desk', 1, 'Sales', null), ('admin', 'desk', 2, 'Admin', 1),
    ('home', 'bar', 1, 'Home', null), ('folder', 'bar', 2, 'Folder', null), ('drop', 'folder', 1, 'Drop', null), ('move', 'folder', 2, 'Move', null),
    ('target', 'folder', 3, 'Target', null), ('stay', 'target', 1, 'Stay', null);
insert into config_nodos (codigo_nodo, codigo_nodo_padre, orden, nombre, url, sentencia_sql) values
    ('items', 'sales', 1, 'Items', 'list/sysTestItem', 'select Name as Id, Name as Nombre from sysTestItem where ItemId between -4 and -2 order by ItemId desc');
insert into config_nodos (codigo_nodo, codigo_nodo_padre, orden, nombre, proceso, origen, destino) values
    ('rename', 'sales', 2, 'Rename items', 'sysTestRename', 'sysTestItem', 'sysTestItem');
insert into config_interfaz (interfaz, codigo_nodo, codigo_nodo_principal) values ('Desktop', 'desk', 'bar');
insert into config_noticias (id_noticia, titulo, texto, tipo_sys) values
    (-1, 'Welcome', 'Hello', null), (-2, 'Admins', 'Only admins', null), (-3, 'Other', 'Elsewhere', 'OTHER'), (-4, 'Users', 'For users', 'USER');
insert into config_noticias_usuarios (id_noticia, codigo_usuario)
select n, (select UserId from sysUser where UserName = 'admin') from unnest(array[-1, -2]) n
union all select n, (select UserId from sysUser where UserName = 'user') from unnest(array[-1, -3, -4]) n;

-- Contact lists of BrireZaUnitTest's ListaTest.vb (db/84_lists.sql): two contacts, a list and a list that the tests link to MailChimp.
insert into Contactos (IdContacto, Nombre, E_Mail) values (-11, 'Ana Lista', 'ana.lista@example.com'), (-12, 'Blas Lista', 'blas.lista@example.com');
insert into crm_Listas (IdLista, Descrip) values (-11, 'Clientes'), (-12, 'Boletín');

-- BrireZaUnitTest's ObjetivoTest.vb (db/40_crm.sql): three opportunity types and an employee's objective for the first.
insert into crm_Oportunidades_Tipos (IdTipo, Descrip) values (-1, 'Nueva'), (-2, 'Renovación'), (-3, 'Ampliación');
insert into crm_Objetivos_Meses_OpTipos (IdDoc, IdEmpleado, Year, Month, IdTipoOportunidad, CantOpNuevas, ImpOpNuevas) values (-1, 1, 2030, 3, -1, 4, 1000);

-- IP lockouts of tests/ObjectProcessTests.cs (db/88_objectprocesses.sql).
insert into sysIPLockout (IPAddress, FailedAttempts, LockedUntil) values ('10.0.0.1', 3, null), ('10.0.0.2', 5, '2030-01-01 10:00'), ('10.0.0.3', 2, null), ('10.0.0.4', 1, null);

-- Calendar events of tests/ExportTests.cs (db/87_exports.sql): one to mail as an invitation, one without dates.
insert into sysCalendarEvent (EventId, StartDate, EndDate, Name, Organizer, OrganizerEmail, Summary, Subject, guid) values
    (-1, '2030-03-04 09:30', '2030-03-04 11:00', 'Room 2', 'Ana Org', 'ana@example.com', 'Review, plan; go', 'Quarterly review', 'EVT-1'),
    (-2, null, null, 'Room 3', 'Ana Org', 'ana@example.com', 'Undated', 'Undated', 'EVT-2');

-- Follow-ups of BrireZaUnitTest's ActuacionTest (db/89_followups.sql): an account, its default contact and an opportunity; each
-- test makes its own follow-ups for the account 'ACT'.
insert into Contactos (IdContacto, Nombre, IdCliente) values (-21, 'Carla Actuación', 'ACT');
insert into Clientes_Datos (IdCliente, Cliente, IdContacto) values ('ACT', 'Actuaciones SL', -21);
insert into crm_Oportunidades (IdOportunidad, IdCliente, Descrip) values (-21, 'ACT', 'Renovación');

-- SysProcess.Employees.cs's tests (db/92_sysprocess_employees.sql): an object view.
insert into sysObjectView (ViewId, SetName, SetSendTo, ViewSQL) values (-1, 'Weekly', null, 'select 1');

-- Schedulers of tests/SchedulerTests.cs (db/94_scheduler.sql): events of admin and user, a calendar over them, its modules;
-- the role of 'user' may view the events but not change them.
drop table if exists sysTestEvent;
create table sysTestEvent (EventId int primary key, UserId int, StartDate timestamp, StartTime text, EndDate timestamp, Duration int, Color text, TextColor text, AllDay boolean);
insert into sysObject (ObjectName, TableName, KeyFields) values ('sysTestEvent', 'sysTestEvent', 'EventId');
insert into sysObjectRight (ObjectName, RoleId) values ('sysTestEvent', 2);
insert into sysTestEvent select -1, UserId, '2030-05-01 23:30', '23:30', '2030-05-01', 90, 'red', 'white', false from sysUser where UserName = 'admin';
insert into sysTestEvent select -2, UserId, '2030-05-03 09:00', '09:00', '2030-05-03', null, 'blue', 'black', true from sysUser where UserName = 'user';
insert into sysTestEvent select -3, UserId, '2030-06-10 09:00', '09:00', '2030-06-10', 30, 'red', 'white', false from sysUser where UserName = 'admin';
insert into CRM_SCHEDULERS_CONFIG (FILTER_SCHEDULER, SCHEDULER_NAME_EDIT, SC_DESCRIPTION, FILTER_OBJECT_EDIT, SELECT_START_DATE_EDIT, SELECT_END_DATE_EDIT,
    SELECT_START_TIME_EDIT, SELECT_DURATION_EDIT, SELECT_COLOR_EDIT, SELECT_FILTER_EDIT, TEMPLATE_HTML_EDIT, EVENT_CLICK_PAGE_TARGET_EDIT, LIMIT_EVENT_DRAG_EDIT)
values ('testCalendar', 'Test calendar', 'Events', 'sysTestEvent', 'StartDate', 'EndDate', 'StartTime', 'Duration', 'Color', 'UserId', '<b>[[Event]]</b>', '_self', true);
insert into sysModule (ModuleName, SchedulerName) values ('testScheduler', 'testCalendar');
insert into sysModule (ModuleName, ObjectName, ObjectFilter) values ('testSchedulerOwn', 'CRM_SCHEDULERS_CONFIG', 'FILTER_SCHEDULER = ''testCalendar''');
insert into sysModule (ModuleName, Path) values ('testRss', 'http://127.0.0.1:18093/feed'), ('testRssDown', 'http://127.0.0.1:18094/feed');
insert into sysModule (ModuleName, ObjectFilter, SQLSentence, TransformFilePath, Params) values
    ('testSqlFeed', 'Quantity > 2', 'select Name from sysTestItem where ItemId < -1 order by ItemId', '~/testFeed.xsl', 'Label="Rows"');
insert into sysModule (ModuleName, Path) values ('testMarket', 'http://127.0.0.1:18095/');
insert into Modules (ModuleName, Version) values ('mktCrm', '1.0'), ('mktGlobal', '2.0');

-- tests/CoreTests.cs: a procedure with two result sets (a function returning one cursor per result set).
create function sysTestTwoSets(Top int) returns setof refcursor language plpgsql as $$
declare
    users refcursor := 'users';
    numbers refcursor := 'numbers';
begin
    open users for select UserName from sysUser;
    return next users;
    open numbers for select n from generate_series(1, Top) n;
    return next numbers;
end $$;

-- Documents and chatter (tests/DocumentTests.cs, db/74_documents.sql): a file browser over an opportunity's folder.
insert into sysModule (ModuleName, ObjectName, ObjectFilter, Path) values ('testFiles', '#object#', '#where#', '~/testFiles/{IdOportunidad}');
insert into crm_Oportunidades (IdOportunidad, IdCliente, Descrip) values (-22, 'ACT', 'Ampliación');


-- Charts, network maps, Kanban boards, planners and timelines of tests/ViewTests.cs (db/75_views.sql): two projects,
-- the tasks of each, and the modules over them.
drop table if exists sysTestTask, sysTestProject;
create table sysTestProject (ProjectId int primary key, Name text);
create table sysTestTask (TaskId int primary key, ProjectId int, Title text, Status text, Position int, Resource text, StartDate timestamp, EndDate timestamp);
insert into sysObject (ObjectName, TableName, KeyFields, Description) values ('sysTestProject', 'sysTestProject', 'ProjectId', 'Project {Name}'), ('sysTestTask', 'sysTestTask', 'TaskId', 'Task {Title}');
insert into sysObjectRelation (ObjectName, RelationName, RelatedObject, Description, ParentFields, ChildFields, MenuOrder) values
    ('sysTestProject', 'sysTestTask', 'sysTestTask', 'Tasks', 'ProjectId', 'ProjectId', 1), ('sysTestProject', 'namesakes', 'sysTestProject', 'Namesakes', 'Name', 'Name', 2);
insert into sysTestProject values (-1, 'Alpha'), (-2, 'Beta');
-- A projects' form whose load process unlocks a new record's key (tests/WebTests.cs).
insert into sysObject (ObjectName, TableName, KeyFields, LoadProcessName) values ('sysTestProjectForm', 'sysTestProject', 'ProjectId', 'sysUnlockKeyFieldsLoadProcess');
insert into sysObjectProperty (ObjectName, PropertyName, DataType, PropertyOrder, Locked) values ('sysTestProjectForm', 'ProjectId', 'System.Int32', 1, true), ('sysTestProjectForm', 'Name', 'System.String', 2, false);
insert into sysTestTask values (-1, -1, 'Plan', 'todo', 2, 'ann', '2030-05-06 09:00', '2030-05-06 11:00'), (-2, -1, 'Build', 'todo', 1, 'bob', '2030-05-07 09:00', '2030-05-08 18:00'),
    (-3, -1, 'Test', 'done', 1, 'ann', '2030-05-09 09:00', '2030-05-09 12:00'), (-4, -2, 'Ship', 'todo', 1, 'bob', '2030-05-10 09:00', '2030-05-10 10:00'),
    (-5, -2, 'Polish', 'todo', 2, null, null, null);
insert into FLEXIWEB_CHARTSETTINGS (ChartSettingName, LegendPosition, Stacked) values ('testChart', 'bottom', true);
insert into sysModule (ModuleName, ObjectFilter, SQLSentence, ChartSettingName, ChartTypeId, Labels, ChartValues, Series, Title, ToolbarId) values
    ('testChart', 'ItemId < -1', 'select Name, Quantity, ''q'' as Serie, ''red'' as backgroundColor from sysTestItem order by ItemId desc', 'testChart', 'bar', 'Name', 'Quantity', 'Serie', 'Items', 'testBar'),
    ('testChartNoSql', null, null, 'testChart', 'bar', 'Name', 'Quantity', 'Serie', 'None', null);
insert into sysModule (ModuleName, SQLSentence, ChartSettingName, ChartTypeId, Labels, ChartValues, Series, MixedChartTypes, MixedChartLabels, ChartLineFill) values
    ('testMixedChart', 'select Title, Position from sysTestTask where ProjectId = -1 order by TaskId desc;select Title, Position * 10 as Position from sysTestTask where TaskId = -4',
     'Default', 'bar', 'Title', 'Position', 'Status', 'line|bar', 'Alpha|Beta', true);

-- Payments and their receipts (db/76_reports.sql): bills due of the account 'ACT' and one of another account.
insert into Clientes_Datos (IdCliente, Cliente) values ('CBR', 'Cobros Otro SL');
insert into Clientes_Efectos (IdDoc, IdFactura, IdEfecto, IdCliente, Importe, Vencimiento) values
    (-31, 310, 1, 'ACT', 120.50, '2030-01-31'), (-32, 310, 2, 'ACT', 79.50, '2030-02-28'), (-33, 330, 1, 'CBR', 50, '2030-01-31');

-- Forms of tests/FormTests.cs (db/73_forms.sql, the opportunity's form in db/91_crm_seed.sql): one won and one open.
insert into crm_Oportunidades (IdOportunidad, IdCliente, Descrip, IdEstado, MotivoEstado, ImporteProbable) values
    (-91, 'ACT', 'Maintenance', 1, 'Best price', 1000), (-92, 'ACT', 'Training', 0, null, 500), (-93, 'CBR', 'Audit', 2, 'Late', 300);
-- Searches, saved searches and the record jobs (List, Entity, Page, WA_Entity; tests/RecordTests.cs).
insert into sysObjectProperty (ObjectName, PropertyName, DataType, PropertyOrder) values
    ('sysTestItem', 'ItemId', 'System.Int32', 1), ('sysTestItem', 'Name', 'System.String', 2), ('sysTestItem', 'Quantity', 'System.Int32', 3)
on conflict do nothing;
update sysObjectProperty set Label = 'How many' where ObjectName = 'sysTestItem' and PropertyName = 'Quantity';
insert into flxFilter_Searches values ('7e570000-0000-4000-8000-000000000001', 'Items', 'sysTestItem', 'sysTestItem.ItemId < 0');
insert into flxFilter_SearchProperties (SearchId, ObjectName, PropertyName, Operator, PropertyOrder) values
    ('7e570000-0000-4000-8000-000000000001', 'sysTestItem', 'Name', 'like', 1), ('7e570000-0000-4000-8000-000000000001', 'sysTestItem', 'Quantity', 'in', 2);
-- A row saved with the object's processes before and after (tests/ObjectsTests.cs): the check refuses a quantity below
-- zero, the after-insert process logs the row's name; an update first asks the browser.
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, BeforeInsert, AfterInsert, BeforeUpdate) values ('sysTestSaved', 'sysTestItem', 'ItemId', 'ItemId', 'sysTestSavedCheck', 'sysTestSavedLog', 'sysTestAsk');
insert into sysProcess (ProcessName, ProcessType, ProcedureName) values ('sysTestSavedCheck', 1, 'systestsaved_check'), ('sysTestSavedLog', 1, 'systestsaved_log');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values ('sysTestAsk', 'OBRIVIA.Tests', 'OBRIVIA.Tests.TestProcesses', 'Ask');
insert into sysProcessParam (ProcessName, ParamName) values ('sysTestSavedCheck', 'Quantity'), ('sysTestSavedLog', 'Name');
create or replace function systestsaved_check(quantity int) returns void language plpgsql as $$
begin
    if quantity < 0 then raise exception 'Quantity below zero'; end if;
end $$;
drop table if exists sysTestSavedLog;
create table sysTestSavedLog (Name text);
create or replace function systestsaved_log(name text) returns void language sql as $$
    insert into sysTestSavedLog (Name) values (name)
$$;

-- SysProcess.UsersAndImports and FormLogic (tests/SysProcessUsersAndImportsTests.cs, db/93_sysprocess.sql): a view of the test projects that the
-- auditing plan form lists the columns of; an import setting and a user's stored value.
delete from Objects_Views where ObjectName = 'sysTestProject';
insert into Objects_Views values ('sysTestProject', 'ByName', 'select Name, ProjectId from sysTestProject');
insert into sysImportSetting (ImportSettingId, Name, Folder) values (-1, 'Prices', '~/imports/prices'), (-2, 'Stock', '~/imports/stock');
insert into sysLocalStorage (StorageId, UserId, StorageKey, StorageValue) values (-1, 1, 'theme', 'dark'), (-2, 1, 'rows', '25');
-- A Kanban board of each project: its columns (a view of the project), the cards of its tasks (a view of the tasks) by
-- position, a saved card order for project -1, and the process a card's move runs.
insert into sysObjectDataView (ObjectName, ViewName, SQLSentence) values
    ('sysTestProject', 'statusColumns', 'select ProjectId, ''todo'' as ColumnId, ''To do'' as Descrip from sysTestProject union all select ProjectId, ''done'', ''Done'' from sysTestProject'),
    ('sysTestTask', 'taskCards', 'select TaskId, ProjectId, Status, Position, upper(Title) as Caption from sysTestTask');
insert into flxApp_KanbanSettings (flxApp_KanbanSettings_Name, flxApp_KanbanSettings_BoardTitleTemplate, flxApp_KanbanSettings_BoardDescripTemplate, flxApp_KanbanSettings_ColumnViewName,
    flxApp_KanbanSettings_ColumnDescripField, flxApp_KanbanSettings_ColumnIdField, flxApp_KanbanSettings_CardObjectName, flxApp_KanbanSettings_CardViewName, flxApp_KanbanSettings_CardIdField,
    flxApp_KanbanSettings_CardColumnIdField, flxApp_KanbanSettings_CardDescripField, flxApp_KanbanSettings_CardContentTemplate, flxApp_KanbanSettings_onChangeColumnProcess, flxApp_KanbanSettings_EndBoxText)
values ('testBoard', 'Board {Name}', 'Project {ProjectId}', 'statusColumns', 'Descrip', 'ColumnId', 'sysTestTask', 'taskCards', 'TaskId', 'Status', 'Caption', '<b>{Caption}</b>', 'sysTestTaskMove', 'Done');
insert into flxApp_KanbanSettingsOrders values ('testBoard', 'Position', 1, 'asc'), ('testBoard', 'TaskId', 2, 'desc');
insert into flxApp_Kanban values ('testBoard', '-1', '-2,-1,-3');
insert into flxFilter_Searches values ('7e570000-0000-4000-8000-000000000002', 'Tasks', 'sysTestTask', 'sysTestTask.Position < 3'),
    ('7e570000-0000-4000-8000-000000000004', 'All tasks', 'sysTestTask', null);
insert into flxFilter_SearchProperties (SearchId, ObjectName, PropertyName, Operator, PropertyOrder) values ('7e570000-0000-4000-8000-000000000002', 'sysTestTask', 'Status', '=', 1);
insert into sysObjectProperty (ObjectName, PropertyName, DataType, PropertyOrder) values ('sysTestTask', 'Status', 'System.String', 2);
insert into sysModule (ModuleName, ObjectName, ObjectFilter, KanbanSettingsName, ToolbarId) values ('testKanban', '$self', '$record', 'testBoard', 'testBar'), ('testKanbanNone', '$self', '$record', null, null);
insert into sysProcess (ProcessName, ProcessType, ProcedureName) values ('sysTestTaskMove', 1, 'systesttask_move');
insert into sysProcessParam (ProcessName, ParamName, PropertyOrder) values ('sysTestTaskMove', 'TaskId', 1), ('sysTestTaskMove', 'Status', 2);
create or replace function systesttask_move(taskid int, status text) returns void language sql as $$
    update sysTestTask set Status = systesttask_move.status where TaskId = systesttask_move.taskid $$;

-- A planner of the tasks by resource (sysTestResource), a week at a time; the tasks without a date are its draggable cards.
drop table if exists sysTestResource;
create table sysTestResource (ResourceId text primary key, Name text);
insert into sysTestResource values ('ann', 'Ann'), ('bob', 'Bob'), ('cy', 'Cy');
insert into sysObject (ObjectName, TableName, KeyFields, Description) values ('sysTestResource', 'sysTestResource', 'ResourceId', 'Resources');
insert into sysObjectDataView (ObjectName, ViewName, SQLSentence) values
    ('sysTestResource', 'resourceRows', 'select ResourceId, Name from sysTestResource'),
    ('sysTestTask', 'plannerCards', 'select TaskId, Title, Resource, StartDate, EndDate, ProjectId from sysTestTask'),
    ('sysTestTask', 'unplanned', 'select TaskId, Title from sysTestTask where StartDate is null');
insert into flxApp_Planner values ('testPlanner', 'Tasks', 'byResource', false), ('testPlannerEmpty', 'Nothing', null, false);
insert into flxApp_PlannerModes (ModeId, PlannerId, ModeName, ModeTitle, GroupingObject, GroupingView, GroupingId, GroupingTemplate) values
    ('byResource', 'testPlanner', 'By resource', '{Name}', 'sysTestResource', 'resourceRows', 'ResourceId', '<b>{name}</b>');
insert into flxApp_PlannerModesCards (ModeCardId, ModeId, CardObjectName, CardView, CardRowId, CardDate, CardBody, CardOrder, Draggable, DraggableObjectName, DraggableView,
    DraggableObjectId, DraggableBody, DraggableTitle, DraggableRows, Editable, EditableTarget)
values ('taskCard', 'byResource', 'sysTestTask', 'plannerCards', 'Resource', 'StartDate', '{title}', 1, true, 'sysTestTask', 'unplanned', 'TaskId', '{title}', 'To plan', 10, true, 'main');
insert into sysModule (ModuleName, ObjectName, ObjectFilter, PlannerSettings, ToolbarId) values ('testPlanner', 'sysTestTask', null, 'testPlanner', 'testBar'),
    ('testPlannerEmpty', 'sysTestTask', null, 'testPlannerEmpty', null);

-- OBRIVIA.Processes' services (tests/CronProcessesTests.cs, db/95_services.sql): sofUser -> rSES_USERID.
insert into flxSettingsUsers (UserID, rSES_USERID) values ('admin', 'SES-ADMIN'), ('user', 'SES-USER');
insert into sysPage (PageName, Descrip, PageType, ObjectName, Script) values
    ('testPage', 'Items', null, null, 'start();'), ('testItemView', '[[-Empty-]]', 'view', 'sysTestItem', null), ('testItemEdit', 'New item', 'edit', 'sysTestItem', null);
insert into sysPageModule (PageName, ModuleName, ModuleOrder, TabName, SQLEnabled, ConnStringID, WebComponent, ShowWhenNew) values
    ('testPage', 'testPageGrid', 1, null, null, null, 'flx-grid', true),
    ('testPage', 'testPageOff', 2, null, 'select 0', 'DataConnectionString', 'flx-grid', true),
    ('testPage', 'testPageTabs', 3, null, null, null, 'flx-tab', true),
    ('testPage', 'testPageTabA', 4, 'testPageTabs', null, null, 'flx-grid', true),
    ('testPage', 'testPageTabB', 5, 'testPageTabs', 'select count(*) from sysTestItem where ItemId = -99', 'DataConnectionString', 'flx-grid', false),
    ('testItemView', 'testItemBig', 1, null, 'select count(*) from sysTestItem where ItemId = {ItemId} and Quantity > 2', null, 'flx-form', true),
    ('testItemView', 'testItemNotes', 2, null, null, null, 'flx-form', false);
insert into sysPageRight values ('testPage', 2), ('testItemEdit', 2);

-- SysProcess.ExportAndMail (tests/SysProcessExportAndMailTests.cs): two tables whose rows carry the date they changed.
drop table if exists sp5Prices, sp5Stock;
create table sp5Prices (PriceId int primary key, Item text, ModifiedDate timestamp);
create table sp5Stock (StockId int primary key, Item text, ModifiedDate timestamp);
insert into sp5Prices values (1, 'bolt', '2030-01-05'), (2, 'nut', '2030-02-01'), (3, 'gear', '2029-12-01');
insert into sp5Stock values (1, 'bolt', '2029-06-01');
-- A timeline of a project's tasks, grouped by resource.
insert into sysObjectProperty (ObjectName, PropertyName, DataType, PropertyOrder) values ('sysTestTask', 'Resource', 'System.String', 1);
insert into cgTimelineSetting (TimelineSettingName, TimelineSettingDescrip, ObjectName, Editable, WithGroups, PropertyDescrip, PropertyStartDate, PropertyEndDate, PropertyGroup,
    GroupIdField, ItemContentTemplate, OnMoveFunction, CustomOptions, DefaultTime, MaxItems)
values ('testTimeline', 'Tasks', 'sysTestTask', true, true, 'Title', 'StartDate', 'EndDate', 'Resource', 'Resource', '<b>{Title}</b>', 'moveTask', '{"owner": "{UserName}"}', 60, 100);
insert into sysModule (ModuleName, ObjectName, ObjectFilter, TimelineSettingName, ToolbarId) values ('testTimeline', '#object#', '#where#', 'testTimeline', 'testBar');

-- Expenses (BrireZaUnitTest GastoTest.vb, db/74_gastos.sql): an employee whose reference is a number, as the expense processes write it.
insert into sysUser (UserName, Email, Reference, RoleId, RoleName) values ('empleado', 'empleado@localhost', '7', 2, 'Users');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, IsCollection, DefaultChild, Description) values ('sysTestItems', 'sysTestItem', 'ItemId', 'ItemId', true, 'sysTestItem', 'All pies');
insert into sysModule (ModuleName, ObjectName, TemplateId, Descrip, GridBarId, ToolbarId) values ('testList', 'sysTestItems', 'testItemsGrid', 'Items', 'testBar', 'testBar');
insert into sysModule (ModuleName, TypeId, SQLSentence, ConnStringID, Descrip) values ('testListSql', 'Sql', 'select Name, Quantity from sysTestItem where ItemId < -1', 'DataConnectionString', 'Pies');
insert into Objects_Templates (TemplateId, Active, IsDefault, ObjectName, TemplateType, Description, Header, Body, Footer, WhereSentence) values
    ('testItemsGrid', 1, 1, 'sysTestItems', 'IsErpGrid', 'Pies', '<table>{{Tlbr-|testBar}}', '<tr><td>{Name}</td></tr>', '</table>', 'sysTestItem.ItemId < -1');
insert into flxs_Preset (presetname, objectname, title, objectwhere, ord) values ('big', 'sysTestItem', 'Big ones', 'Quantity >= @#Least#@', 1);
insert into flxGridSearch (SearchId, ObjectName, UserId, GridSearchName, GridSearchValues, IsGeneric)
    select '7e570000-0000-4000-8000-000000000001'::uuid, 'sysTestItems', UserId::text, 'My pies', '[{"PropertyName": "Name", "Value": "pie"}]', false from sysUser where UserName = 'admin'
    union all select '7e570000-0000-4000-8000-000000000001', 'sysTestItems', '0', 'Everyone''s', '[]', true
    union all select '7e570000-0000-4000-8000-000000000001', 'sysTestItems', UserId::text, 'Not mine', '[]', false from sysUser where UserName = 'user';
update sysObject set DeleteConfirm = 'Delete {Count} items?' where ObjectName = 'sysTestItems';
update sysObject set DeleteConfirm = 'Delete {Name}?' where ObjectName = 'sysTestItem';
insert into sysObjectProcess (ObjectName, ProcessName, MenuText, Defaults, IsButton) values ('sysTestItem', 'sysTestCount', 'Count {Name}', '{"Least": "{Least}"}', true);



-- Reports of tests/ReportTests.cs (db/76_reports.sql): over the items -2 to -4, a DevExpress sheet, a Crystal card, a sheet
-- naming a column the items lack, and Excel exports.
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, IsCollection, DefaultChild) values ('sysTestReportItems', 'sysTestItem', 'ItemId', 'ItemId', true, 'sysTestItem');
insert into sysObjectReport (ObjectName, ReportName, ReportDescrip) values ('sysTestReportItems', 'itemSheet', 'Sheet'), ('sysTestItem', 'itemCard', 'Card');
insert into sysReport (ReportName, Description, ReportTypeId, PreWhere, Layout) values
    ('itemSheet', 'Sheet of {Name}', '1', 1, '<Report Title="Items"><Parameter Name="Owner" Value="nobody" /><Field Name="Name" Caption="Item" /><Field Name="Quantity" Caption="Qty" /></Report>'),
    ('itemCard', 'Card of {Name}', '2', 0, '<Report Title="Card"><Parameter Name="Owner" /><Field Name="Name" /></Report>'),
    ('itemBroken', 'Broken', '1', 0, '<Report Title="Broken"><Field Name="Colour" /></Report>');
insert into sysReportParam (ReportName, ParamName, DefaultValue) values ('itemSheet', 'Owner', '{Name}');
insert into sysObjectDataView (ObjectName, ViewName, SQLSentence) values ('sysTestItem', 'doubled', 'select ItemId, Name, Quantity * 2 as Doubled from sysTestItem');
insert into Aux_ObjectsSilverlightMap (AuxCode, Description, ExecProc) values ('itemsXls', 'items of {Name}', 'doubled');
insert into Rpt_ExcelExport (Id, Title, EntityType, ConnId, SQLQuery) values ('testItemsXls', 'Items', 'Entity', 'DataConnectionString', 'select ItemId, Name, Quantity from sysTestItem'),
    ('testItemsListXls', 'List', 'Collection', null, null);

-- Sys's tests (tests/SysTests.cs): the Desktop interface's skin and its variables (db/76_sys.sql).
update config_interfaz set skin = 'testSkin' where interfaz = 'Desktop';
insert into sysSkinVariable (SkinId, VarName, VarValue) values ('testSkin', 'PrimaryColor', '#00f'), ('testSkin', 'FontSize', '14px');
-- The REST calls (WA_Entity) on the pies: a row object over sysTestItem whose Name is required, its collection, and a
-- process the REST calls may run (it multiplies a pie's quantity by the factor given).
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, WebAPICanInsert, WebAPICanView, WebAPICanEdit, WebAPICanDelete, WebAPICanViewCollection)
    values ('sysTestPie', 'sysTestItem', 'ItemId', 'ItemId', true, true, true, true, true);
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, IsCollection, DefaultChild) values ('sysTestPies', 'sysTestItem', 'ItemId', 'ItemId', true, 'sysTestPie');
insert into sysObjectProperty (ObjectName, PropertyName, DataType, PropertyOrder, Label, IsRequired) values
    ('sysTestPie', 'ItemId', 'System.Int32', 1, 'Id', false), ('sysTestPie', 'Name', 'System.String', 2, 'Pie', true), ('sysTestPie', 'Quantity', 'System.Int32', 3, 'How many', false);
insert into sysProcess (ProcessName, ProcessType, ProcedureName, WebApiCanView) values ('sysTestPieDouble', 1, 'systestpie_double', true);
insert into sysProcessParam (ProcessName, ParamName, PropertyOrder) values ('sysTestPieDouble', 'ItemId', 1), ('sysTestPieDouble', 'Factor', 2);
create or replace function systestpie_double(itemid int, factor int) returns void language sql as $$
    update sysTestItem set Quantity = Quantity * systestpie_double.factor where ItemId = systestpie_double.itemid $$;


-- Offline (tests/OfflineTests.cs): the app demo.app (active; its packets go to ofltestReceived, its documents to
-- files under /tmp/obrivia-offline, through the process ofltestAfterSync) and off.app (inactive); their resources; two syncs; queued pushes (one to no device); an object of
-- its mobile database.
insert into oflAppConfiguration (Name, Active, eventAfterSync, FileName) values ('demo.app', true, 'ofltestAfterSync', 'download/contactos.csv'), ('off.app', false, null, null);
insert into oflAppVariable values ('demo.app', 'Visits', 'Sales'), ('demo.app', 'Orders', 'Sales');
insert into oflAppCategory (AppName, Name, iName, cName) values ('demo.app', 'Clients', 'users', 'blue'), (null, 'Home', 'home', 'grey');
insert into oflAppText (AppName, Kind, Text) values ('demo.app', 'Translation', 'es'), ('demo.app', 'Reference', 'ref-1');
insert into oflAppScript values ('demo.app', 'user={UserName}'), (null, 'base');
insert into sysApplication values ('demo.app', 'Demo');
insert into ofapp_oflSync (SyncId, AppName, UserName, SyncType) values ('ofltest-1', 'demo.app', 'admin', 'Full'), ('ofltest-2', 'demo.app', 'admin', 'Full');
insert into ofapp_oflAppData (SyncId, AppName, UserName, TableName, PageNumber, PacketType, DataValue) values
    ('ofltest-1', 'demo.app', 'admin', 'visits', 1, 'Data', '[{"client":"A"},{"client":"B"}]'),
    ('ofltest-1', 'demo.app', 'admin', 'visits', 2, 'Data', '[{"client":"C"}]'),
    ('ofltest-1', 'demo.app', 'admin', 'oflDocuments', 1, 'Doc', '[{"DocGuid":"ofltest-doc","ObjectName":"visits","B64":"aG9sYQ=="}]'),
    ('ofltest-2', 'demo.app', 'admin', 'orders', 1, 'Data', '[{"order":7}]');
drop table if exists ofltestReceived;
create table ofltestReceived (TableName text, Row jsonb);
create or replace function ofltestAfterSync(ReceivedData text, REceivedDocs text) returns table (TableName text, Rows bigint) language plpgsql as $$
declare packet text;
begin
    foreach packet in array string_to_array(coalesce($2, ''), '^') loop
        if packet <> '' then
            insert into ofapp_oflDocuments (DocGuid, ObjectName, B64, SyncData)
            select d->>'DocGuid', '/tmp/obrivia-offline/' || (d->>'ObjectName'), d->>'B64', 'received'
            from jsonb_array_elements((replace(substr(packet, position('_>' in packet) + 2), '|', ',') || ']')::jsonb) d
            on conflict (DocGuid) do update set B64 = excluded.B64, SyncData = excluded.SyncData;
        end if;
    end loop;
    foreach packet in array string_to_array(coalesce($1, ''), '^') loop
        if packet <> '' then
            insert into ofltestReceived select split_part(packet, '_>', 1), jsonb_array_elements((replace(substr(packet, position('_>' in packet) + 2), '|', ',') || ']')::jsonb);
        end if;
    end loop;
    return query select r.TableName, count(*) from ofltestReceived r group by r.TableName;
end $$;
insert into sysProcess (ProcessName, ProcessType, ProcedureName, ConnStringId) values ('ofltestAfterSync', 1, 'ofltestAfterSync', 'DataConnectionString');
insert into sysProcessParam (ProcessName, ParamName) values ('ofltestAfterSync', 'ReceivedData'), ('ofltestAfterSync', 'REceivedDocs');
insert into oflPushMessage (messageId, copyNumber, UserName, deviceToken, Platform, Title, Text, JSCode, CausesSync) values
    (1, 1, 'admin', 'device-a', 'android', 'Visit', 'New visit', 'openVisit(1)', true),
    (1, 2, 'admin', 'device-b', 'ios', 'Visit', 'New visit', 'openVisit(1)', true),
    (2, 1, 'user', '', 'android', 'Order', 'New order', '', false);
insert into PWA_OFFLINE_OBJECT values ('ofltest', 'oflAppConfiguration', true, true);
-- SysProcess.Settings and .LoginAndDatabase (tests/SysProcessSettingsTests.cs, SysProcessLoginAndDatabaseTests.cs): an object's gallery of three images, the ERP
-- variables of both users (admin: reference R1/S1, whose tables are in ERP2; user: none), R1/S1's session statements,
-- a procedure to edit and the stored process it is linked to, and the texts to translate.
insert into _xSys_ImgImages (IdObject, IdImage, Area, ObjectName, Priority, "default") values
    ('sp3Obj', '7', 'sp3A1', 'sp3Obj', 1, 1), ('sp3Obj', '7', 'sp3A2', 'sp3Obj', 2, 0), ('sp3Obj', '7', 'sp3A3', 'sp3Obj', 3, 0);
insert into sysUserVar (UserName, VarName, VarValue) values
    ('admin', 'USER_ERP', 'false'), ('admin', 'USER_REF', 'R1'), ('admin', 'USER_SUBREF', 'S1'), ('user', 'USER_ERP', 'false'), ('user', 'USER_REF', null), ('user', 'USER_SUBREF', null);
insert into sysERPUser (Reference, TablePrefix) values ('R1', 'ERP2');
insert into sysERPLoginContext (Project, Reference, SubReference, Step, PreSQLContext, SQLContext, PostSQLContext) values
    ('CRM', 'R1', 'S1', 1, null, 'set search_path to public', null), ('CRM', 'R1', 'S1', 2, null, 'set datestyle to ISO', null),
    ('CRM', 'PORTAL', 'PORTAL', 1, 'set timezone to UTC', 'set search_path to public', 'reset timezone');
insert into Procedure_Protect (YourName, onConnection, linkedConfig, ProcessName, ProcessType) values ('sp4_old', 'DataConnectionString', 'sp4Proc', 'sp4Proc', 1);
insert into sysProcess (ProcessName, ProcessType, ProcedureName, ConnStringId) values ('sp4Proc', 1, 'sp4_New', 'DataConnectionString');
insert into sysTranslation (Area, Text, Language, Translation) values ('UI_AREA', 'Save', 'en', 'Save'), ('UI_AREA', 'Close', 'en', 'Close'), ('UI_AREA', 'Close', 'fr', 'Fermer');

insert into oflAppObject values ('demo.app', 'oflAppConfiguration');
insert into sysObjectDataView (ObjectName, ViewName, SQLSentence, PrimaryKeys) values ('oflAppConfiguration', 'ofltestActiveApps', 'select Name as "Name", FileName as "FileName" from oflAppConfiguration where Active', 'Name');
insert into sysHelpPage values ('testHelp', 'es', 'Ayuda', 'Texto'), ('testHelp', 'en', 'Help', 'Text');
insert into sysExternalAuth values ('EXTAPI', 'testApi', 'http://127.0.0.1:18099/api', 'token-1');
insert into sysPage (PageName, Descrip) values ('testDesigned', 'Designed');
insert into sysPageModule (PageName, ModuleName, ModuleOrder, ShowWhenNew) values ('testDesigned', 'testDesignA', 1, false), ('testDesigned', 'testDesignB', 2, true);
insert into flxFilter_SearchCriteria values ('testFindPies', 'sysTestItem', 'Pies', 'Name', 1), ('testFindUsers', 'sysUser', 'Users', 'UserName, Email', 2);


-- Add-ons (tests/AddonsTests.cs, db/95_services.sql): the post-process of the test packages.
insert into sysProcess (ProcessName, ProcessType, ProcedureName) values ('testAddonSetup', 1, 'testaddon_setup');
insert into sysProcessParam (ProcessName, ParamName, DataType, PropertyOrder) values ('testAddonSetup', 'Greeting', 'string', 1);
drop table if exists sysTestAddonSetup;
create table sysTestAddonSetup (Greeting text);
create or replace function testaddon_setup(greeting text) returns void language sql as $$
    insert into sysTestAddonSetup values ($1) $$;


-- Downloads through the host (tests/WebTests.cs): an image kept in a folder of the server, outside the application.
insert into sysObject (ObjectName, TableName, KeyFields) values ('sysTestPictures', 'sysTestItem', 'ItemId');
insert into sysObjectProperty (ObjectName, PropertyName, DataType, ControlType, DetachedFromDB, ExtensionId, RootPath, RootPathType) values
    ('sysTestPictures', 'Picture', 'System.String', 'image', true, 'ImageExtensions', '/tmp/obrivia-images/{ItemId}', 'physicalResourcesPath');

-- The form designer (tests/DesignerTests.cs, db/77_designer.sql): an object (and a collection of it), a process and a
-- report whose forms it lays out, one row each, and a search over the object.
drop table if exists sysTestDesign;
create table sysTestDesign (DesignId int primary key, Name text, Notes text);
insert into sysObject (ObjectName, TableName, KeyFields, IsCollection, DefaultChild) values ('sysTestDesign', 'sysTestDesign', 'DesignId', false, null),
    ('sysTestDesigns', 'sysTestDesign', 'DesignId', true, 'sysTestDesign');
insert into sysObjectProperty (ObjectName, PropertyName, DataType, PositionY) values
    ('sysTestDesign', 'DesignId', 'System.Int32', 0), ('sysTestDesign', 'Name', 'System.String', 1), ('sysTestDesign', 'Notes', 'System.String', 2);
insert into sysProcess (ProcessName, ProcessType, ProcedureName) values ('sysTestDesignRun', 1, 'systestdesign_run');
insert into sysProcessParam (ProcessName, ParamName, PositionY) values ('sysTestDesignRun', 'First', 0), ('sysTestDesignRun', 'Second', 1);
insert into sysReport (ReportName, Layout) values ('sysTestDesignSheet', '<Report Title="Designs" />');
insert into sysReportParam (ReportName, ParamName, PositionY) values ('sysTestDesignSheet', 'From', 0), ('sysTestDesignSheet', 'To', 1);
insert into flxFilter_Searches values ('7e570000-0000-4000-8000-000000000003', 'Designs', 'sysTestDesign', null);
insert into flxFilter_SearchProperties (SearchId, ObjectName, PropertyName, PropertyOrder) values
    ('7e570000-0000-4000-8000-000000000003', 'sysTestDesign', 'Name', 1), ('7e570000-0000-4000-8000-000000000003', 'sysTestDesign', 'Notes', 2);
