-- The UI's forms (OBRIVIA.UI's Edit, View, File, Image, Upload), after 72_ui.sql.
-- An object's form: sysObject.LoadProcessName (a form-logic process run when the form opens: a stored
--   procedure given the form as <xml objName=""><property name="" value=""/>...</xml> (Xml) and the user's
--   variables (ContextVars), answering one row per FormAction: PropertyName, changeValue, newValue, ...; or .NET
--   code, whose sysProcess row names its assembly by its file under the application's folder, bin/Name, as the
--   form loads it),
--   Description (the title, {Column} for the row's values), SchemaName, Offline.
-- Its properties (sysObjectProperty): DataType a .NET type name (System.String, System.Int32, ...), Label,
--   DefaultValue (@today, @now, {Column}, {UserId}, ...), ControlType (textbox, dropdown, autocomplete, modal,
--   textarea, file, image), IsRequired, Locked, Hide, CssClass, SQLSentence (a list: Value and Text columns) on
--   ConnStringId, OnChangeProcessName (a form-logic process run when the property changes), SQLValidator, and
--   for files and images ExtensionId (a NAME of OBRIVIA_Configurations: extensions .a|.b, or *), RootPath and
--   RootPathType (files: FisicalServer = a folder of the application, FisicalPublic = of its Documents folder,
--   FisicalDatabase[FullPath] = a folder of the server; images: virtualResourcesPath = of the application,
--   virtualImagesPath = of the ImagesPath setting's folder, physicalResourcesPath[Relative] = of the server).
-- A property's dependencies (sysObjectPropertyDependency): how DependantPropertyName follows PropertyName's value,
--   by SQL on ConnStringId ({Property} for the form's values) or by value lists separated by |.
-- A process's parameters form (Edit.GetProcessParamsTemplate): sysProcessParam's Label, DefaultValue, ControlType,
--   IsRequired, SQLSentence and ConnStringId as for a property; sysProcess's ProcessDescrip (the title),
--   RunButtonText, RunButtonIconName, JSforParams and LoadProcessName (a form-logic process).
-- A search's filter properties (db/71_records.sql) show as a control (flxFilter_SearchProperties.Type: dropdown,
--   modal, ...); a filter property's list may follow another's value (flxFilter_SearchDependencies: its own SQL, or
--   a filter added to the property's list SQL, {Property} for the other's value).
-- Templates: the system's (sysDefaultTemplate, db/71_records.sql: eo = a form, view, blank, blocks) and an object's
--   own by mode (sysObjectTemplate: Mode eo or view, IsDefault). A report's parameters form may run a form-logic
--   process (sysReport.LoadProcessName, db/76_reports.sql).
-- A module may name the template its form shows (TemplateId).
-- A view's parameters (View.GenerateViewParameters, the process sysGenerateViewParameters on a row of
--   FYSys_ViewExtensions): a FYSys_ViewParameters row for each {{column}} of the row's class text (extensionclass), by
--   its namespace, assembly and column (extensionid).

alter table sysObject add column if not exists LoadProcessName text, add column if not exists Description text,
    add column if not exists Offline boolean not null default false, add column if not exists SchemaName text;
alter table sysObjectProperty add column if not exists DetachedFromDB boolean not null default false,
    add column if not exists Label text, add column if not exists DefaultValue text, add column if not exists ControlType text,
    add column if not exists CssClass text, add column if not exists IsRequired boolean not null default false,
    add column if not exists Locked boolean not null default false, add column if not exists Hide boolean not null default false,
    add column if not exists ClientReadOnly boolean not null default false, add column if not exists CanView boolean not null default true,
    add column if not exists CanEdit boolean not null default true, add column if not exists CauseRefresh boolean not null default false,
    add column if not exists PositionX int not null default 0, add column if not exists PositionY int not null default 0,
    add column if not exists Height int not null default 1, add column if not exists SQLSentence text, add column if not exists SQLEditSentence text,
    add column if not exists SQLValueField text, add column if not exists SQLValidator text, add column if not exists ConnStringId text,
    add column if not exists DropDownRows int not null default 0, add column if not exists OnChangeProcessName text,
    add column if not exists WebComponent text, add column if not exists Separator text, add column if not exists ObjNameLink text,
    add column if not exists SecurityObject text, add column if not exists AllowNewObject text, add column if not exists ComboAllowSave_Object text,
    add column if not exists ExtensionId text, add column if not exists RootPath text, add column if not exists RootPathType text,
    add column if not exists CascadeDependencies boolean not null default false;
alter table sysProcessParam add column if not exists Label text, add column if not exists DefaultValue text,
    add column if not exists ControlType text, add column if not exists IsRequired boolean not null default false,
    add column if not exists SQLSentence text, add column if not exists ConnStringId text;
alter table sysProcess add column if not exists ProcessDescrip text, add column if not exists LoadProcessName text,
    add column if not exists RunButtonText text, add column if not exists RunButtonIconName text, add column if not exists JSforParams text;
alter table sysModule add column if not exists TemplateId text;

alter table flxFilter_SearchProperties add column if not exists Type text;

drop table if exists sysObjectPropertyDependency, sysObjectTemplate, OBRIVIA_Configurations, flxFilter_SearchDependencies,
    FYSys_ViewExtensions, FYSys_ViewParameters;

create table sysObjectPropertyDependency (
    ObjectName text collate ci not null,
    PropertyName text not null,
    DependantPropertyName text not null,
    ConnStringId text not null default 'DataConnectionString',
    SQLCustomProperty text, PropertyValue text, CusPropName text,
    SQLEnabled text, EnabledValues text, DisabledValues text,
    SQLVisible text, VisibleValues text, HiddenValues text,
    SQLRequired text, RequiredValues text, NotRequiredValues text,
    SQLComboSentence text, SQLComboFilter text, SQLValue text, SQLClass text, SQLLabel text,
    primary key (ObjectName, PropertyName, DependantPropertyName)
);

create table flxFilter_SearchDependencies (
    SearchId uuid not null references flxFilter_Searches on delete cascade,
    PropertyName text collate ci not null,
    DependantObjectName text collate ci,
    DependantPropertyName text collate ci not null,
    SQLComboSentence text,
    SQLComboFilter text,
    primary key (SearchId, PropertyName, DependantPropertyName)
);

create table sysObjectTemplate (
    ObjectName text collate ci not null,
    TemplateId text collate ci not null,
    Mode text collate ci not null default 'eo',
    IsDefault boolean not null default false,
    Description text,
    TemplateType text,
    Header text,
    Body text,
    Footer text,
    primary key (ObjectName, TemplateId)
);

create table FYSys_ViewExtensions (
    customNameSpace text not null,
    assemblyName text not null,
    extensionclass text not null default '',
    primary key (customNameSpace, assemblyName)
);

create table FYSys_ViewParameters (
    extensionid text generated always as (customNameSpace || '_' || assemblyName || '_' || columnName) stored primary key,
    customNameSpace text not null,
    assemblyName text not null,
    columnName text not null,
    parameterName text not null,
    parameterType text not null default 'String',
    parameterDomain text
);

insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values
    ('FYSys_ViewExtensions', 'FYSys_ViewExtensions', 'customNameSpace, assemblyName', 'ConfConnectionString'),
    ('FYSys_ViewParameters', 'FYSys_ViewParameters', 'extensionid', 'ConfConnectionString');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values ('sysGenerateViewParameters', 'OBRIVIA.UI', 'OBRIVIA.UI.View', 'GenerateViewParameters');
insert into sysObjectProcess (ObjectName, ProcessName, MenuText) values ('FYSys_ViewExtensions', 'sysGenerateViewParameters', 'Generate parameters');

create table OBRIVIA_Configurations (
    NAME text collate ci primary key,
    VALUE text
);

insert into OBRIVIA_Configurations (NAME, VALUE) values
    ('UploadExtensions', '.pdf|.txt|.csv|.png|.jpg'),
    ('UploadExtensionsUsers', '.pdf|.txt|.csv'),
    ('DocumentExtensions', '.pdf|.txt|.doc|.docx'),
    ('ImageExtensions', '.png|.jpg|.jpeg|.gif');

insert into sysDefaultTemplate (TemplateType, Description, Header, Body, Footer) values
    ('eo', 'Form', '<h1>{{FY_TITLE}}</h1>', '{{FY_FIELDS}}', '{{FY_TOOLBAR|main}}'),
    ('view', 'View', '<h1>{{FY_TITLE}}</h1>', '{{FY_FIELDS}}', ''),
    ('blank', 'Parameters', '', '{{FY_FIELDS}}', ''),
    ('blocks', 'Blocks', '', '{{FY_FIELDS}}', '');
