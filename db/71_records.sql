-- Searches, filters and saved searches of the lists (OBRIVIA.Filtering, List.cs, Kanban.cs).
-- A search: a flxFilter_Searches row (its id, a guid, the object it filters, its own condition in AppliesTo, where
--   @UserId stands for the user) and its properties in flxFilter_SearchProperties (the object and property
--   a value is given for, compared by Operator: =, like, in (values separated by |), <, <=, >, >=).
-- The global search: a flxFilter_SearchCriteria row per object (the fields, separated by commas, that the
--   text is looked for in), ordered and checked per user in flxFilter_UserSearchCriteria.
-- A saved search: a user's values of a search (flxGridSearch), generic ones seen by every user.

create table flxFilter_Searches (
    flxFilter_Searches_Id uuid primary key,
    flxFilter_Searches_Name text,
    flxFilter_Searches_ObjectName text collate ci not null,
    flxFilter_Searches_AppliesTo text
);

create view flxv_search as
    select flxFilter_Searches_Id as searchid, flxFilter_Searches_Name as searchname,
           flxFilter_Searches_ObjectName as objectname, flxFilter_Searches_AppliesTo as searchapplyto
    from flxFilter_Searches;

create table flxFilter_SearchProperties (
    SearchId uuid not null references flxFilter_Searches on delete cascade,
    ObjectName text collate ci,
    PropertyName text collate ci not null,
    Operator text not null default '=',
    PropertyOrder int not null default 0,
    primary key (SearchId, PropertyName)
);

create table flxFilter_SearchCriteria (
    SearchId text collate ci primary key,
    ObjectName text collate ci not null,
    Description text,
    SearchFields text not null,
    Ord int not null default 0
);

create table flxFilter_UserSearchCriteria (
    UserId text not null,
    SearchId text collate ci not null references flxFilter_SearchCriteria on delete cascade,
    Ord int,
    Checked boolean,
    primary key (UserId, SearchId)
);

-- Joins added to an object's table where the UI builds a query over it ({0}: the table's name).
create table sysObjectJoin (
    ObjectName text collate ci not null,
    JoinOrder int not null default 0,
    JoinText text not null,
    primary key (ObjectName, JoinOrder)
);

create table flxGridSearch (
    GridSearchId serial primary key,
    SearchId uuid not null references flxFilter_Searches on delete cascade,
    ObjectName text collate ci not null,
    UserId text not null,
    GridSearchName text not null,
    GridSearchValues text,
    IsGeneric boolean not null default false
);

create function _flx_gridsearch_get_forobject(objectname text, userid text)
returns table (gridsearchid integer, searchid text, gridsearchname text, gridsearchvalues text, isgeneric boolean) language sql as $$
    select g.GridSearchId, g.SearchId::text, g.GridSearchName, g.GridSearchValues, g.IsGeneric from flxGridSearch g
    where g.ObjectName = _flx_gridsearch_get_forobject.objectname
      and (g.UserId = _flx_gridsearch_get_forobject.userid or g.IsGeneric)
    order by g.GridSearchName
$$;

-- Pages (OBRIVIA.Environment.Page, OBRIVIA.UI's Page.cs): a sysPage row (PageType view, edit, search or modal_search for the
--   pages found by object: ObjectName is the object, or the collection it is a row of; InterfaceName null = every
--   interface) and its modules in sysPageModule (TabName: the tab module it sits in; SQLEnabled: a query whose value 0
--   keeps the module off the page; ShowWhenNew false: hidden at first on a new row). Who may open a page: an
--   administrator, or a role with a sysPageRight row. sysHelpPage: a window's help by language.
-- sysDefaultTemplate: the template of a type that a list takes when its object has none.
alter table sysObject add column if not exists ImagePath text;
alter table sysObjectRight add column if not exists VisibleFilter text;
alter table sysUser add column if not exists FullName text;

create table sysPage (
    PageName text collate ci primary key,
    Descrip text,
    PageType text,
    ObjectName text collate ci,
    InterfaceName text,
    LayoutName text,
    Script text,
    IconCssClass text
);

create table sysPageModule (
    PageName text collate ci not null references sysPage on delete cascade,
    ModuleName text collate ci not null,
    LayoutPositionId text,
    ModuleOrder int not null default 0,
    TabName text collate ci,
    TabOrder int,
    RelationWhere text,
    SQLEnabled text,
    ConnStringID text,
    WebComponent text not null default 'flx-module',
    ShowWhenNew boolean not null default true,
    IconName text,
    primary key (PageName, ModuleName)
);

create table sysPageRight (
    PageName text collate ci not null references sysPage on delete cascade,
    RoleId int not null,
    primary key (PageName, RoleId)
);

create table sysHelpPage (
    HelpId text collate ci not null,
    Lang text not null,
    Title text,
    Body text,
    primary key (HelpId, Lang)
);

create table sysDefaultTemplate (
    TemplateType text collate ci primary key,
    Description text,
    Header text,
    Body text,
    Footer text
);
insert into sysDefaultTemplate values ('IsErpGrid', 'Grid', '<table>', '<tr>{{Columns}}</tr>', '</table>'), ('IsErpSearch', 'Search', '<table>', '<tr>{{Columns}}</tr>', '</table>');

-- Who viewed which row, and actions done in designers (ProcessManager.LogExternalAction).
create table sysObjectViewLog (
    ViewId serial primary key,
    UserName text not null,
    ObjectName text collate ci not null,
    ObjectWhere text,
    ViewDate timestamp not null
);

create table sysExternalActionLog (
    ActionId serial primary key,
    UserName text not null,
    StartDate timestamp not null,
    EndDate timestamp not null,
    ActionType text,
    Source text,
    ActionName text,
    Description text
);

-- The users as the pages' viewers list reads them.
create view _OBRIVIA_SECURITY_USERS as
    select UserId::text as User_Id, UserName as User_Name, coalesce(FullName, UserName) as Full_Name from sysUser;

-- A page's layout and modules as the page designer saves them (_Modules: the modules as jsonb, one object a module: their
-- places and order are set, modules not given leave the page, the other settings of those that stay are kept).
create function P_OBRIVIA_SAVEPAGECONFIG(_PageName text, objectName text, _LayoutName text, _Modules jsonb default null) returns void language plpgsql as $$
begin
    update sysPage p set LayoutName = _LayoutName, ObjectName = coalesce(P_OBRIVIA_SAVEPAGECONFIG.objectName, p.ObjectName) where p.PageName = _PageName;
    if _Modules is not null then
        delete from sysPageModule pm where pm.PageName = _PageName
            and not exists (select 1 from jsonb_to_recordset(_Modules) as m("ModuleName" text) where m."ModuleName" = pm.ModuleName);
        insert into sysPageModule (PageName, ModuleName, LayoutPositionId, RelationWhere, ModuleOrder, TabName, TabOrder)
        select _PageName, m."ModuleName", m."LayoutPositionId", m."RelationWhere", coalesce(m."Order", 0), m."TabName", m."TabOrder"
        from jsonb_to_recordset(_Modules) as m("ModuleName" text, "LayoutPositionId" text, "RelationWhere" text, "Order" int, "TabName" text, "TabOrder" int)
        on conflict (PageName, ModuleName) do update set LayoutPositionId = excluded.LayoutPositionId, RelationWhere = excluded.RelationWhere,
            ModuleOrder = excluded.ModuleOrder, TabName = excluded.TabName, TabOrder = excluded.TabOrder;
    end if;
end $$;

-- An external API's address (Conf_Value) and token, by type and application.
create table sysExternalAuth (
    Type text not null,
    App_Name text collate ci not null,
    Conf_Value text,
    Token text,
    primary key (Type, App_Name)
);

create function P_OBRIVIA_GET_EXTERNALAUTH(_Type text, _App_Name text) returns setof refcursor language plpgsql as $$
declare
    urls refcursor := 'urls';
    tokens refcursor := 'tokens';
begin
    open urls for select Conf_Value as "Conf_Value" from sysExternalAuth where Type = _Type and App_Name = _App_Name;
    return next urls;
    open tokens for select Token as "Token" from sysExternalAuth where Type = _Type and App_Name = _App_Name and Token is not null;
    return next tokens;
end $$;

-- Lists (OBRIVIA.UI's List.cs): a module's template (TemplateId: one of Objects_Templates, in 84_lists.sql; empty or 0: the
--   object's default of the type), its kind (TypeId: Grid, Sql, ...), title (Descrip), search box (Searcher), pager
--   (PagerType) and the buttons of each row (GridBarId, a toolbar of sysToolbarButton).
-- flxs_Preset: an object's preset filters (objectwhere; {Name} of the defaults and the user's variables), as its
--   list's toolbar offers them.
alter table sysModule add column if not exists TemplateId text, add column if not exists TypeId text, add column if not exists Descrip text,
    add column if not exists Searcher boolean not null default false, add column if not exists PagerType text, add column if not exists GridBarId text;

create table flxs_Preset (
    presetname text collate ci not null,
    objectname text collate ci not null,
    title text,
    objectwhere text,
    iconclass text,
    iconname text,
    titleclass text,
    ord int not null default 0,
    primary key (presetname, objectname)
);
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values ('flxs_Preset', 'flxs_Preset', 'presetname, objectname', 'ConfConnectionString'),
    ('flxv_search', 'flxv_search', 'searchid', 'ConfConnectionString'), ('flxFilter_Searches', 'flxFilter_Searches', 'flxFilter_Searches_Id', 'ConfConnectionString'),
    ('flxGridSearch', 'flxGridSearch', 'GridSearchId', 'ConfConnectionString');
update sysObject set IdentityField = 'GridSearchId' where ObjectName = 'flxGridSearch';

create function _flx_presets_get_objectname(objectname text)
returns table (presetname text, title text, objectname text, iconclass text, iconname text, titleclass text, ord integer) language sql as $$
    select p.presetname, p.title, p.objectname, p.iconclass, p.iconname, p.titleclass, p.ord from flxs_Preset p
    where p.objectname = _flx_presets_get_objectname.objectname order by p.ord
$$;

-- Records (OBRIVIA.UI's Entity.cs): the confirmation text a delete shows (DeleteConfirm: {Column} of the row, {Count} of a
--   collection's rows).
alter table sysObject add column if not exists DeleteConfirm text;
insert into sysObjectRight (ObjectName, RoleId, CanInsert, CanUpdate, CanDelete) values ('flxGridSearch', 2, true, true, true);

-- The REST calls (OBRIVIA.UI's WA_Entity.cs): properties they neither show nor take (WebApiHidden), defaults a bulk insert keeps
--   (PersistDefaultValue), audited objects (Auditable, -1: not audited), related objects they may insert with a row
--   (sysObjectRelation.WebApiCanInsert, in 72_ui.sql), the black lists of request arguments (sysBlackList: URLParams
--   refuses a request, URLParams_Metrics only logs it) and the log of their requests (mdm_ex_logs_webapi).
alter table sysObjectProperty add column if not exists WebApiHidden boolean not null default false,
    add column if not exists PersistDefaultValue boolean not null default false;
alter table sysObject add column if not exists Auditable int not null default -1;

create table sysBlackList (
    ListName text collate ci not null,
    Pattern text not null,
    primary key (ListName, Pattern)
);

create table mdm_ex_logs_webapi (
    log_id serial primary key,
    function_name text,
    ObjectName text,
    ProcessName text,
    ViewName text,
    ObjectWhere text,
    object_id text,
    filter text,
    page int,
    page_size int,
    order_by text,
    body text,
    user_ip text,
    user_browser text,
    petition_type text,
    user_name text,
    user_rol text,
    status_code int,
    log_time timestamp not null default now()
);
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId) values ('mdm_ex_logs_webapi', 'mdm_ex_logs_webapi', 'log_id', 'log_id', 'ConfConnectionString');
