-- A record's documents and chatter (OBRIVIA.UI FileBrowser, DocumentManager, Chatter, ImageManager, ImageRecognitionManager).
-- FileBrowser: a module whose Path is the folder it browses, application-relative ('~/...', under the
-- documents folder ~/Documents), with {Column} values of the module's object ('#object#' and '#where#': the caller's).
alter table sysModule add column if not exists Path text;

delete from sysModule where ModuleName = 'crm_Oportunidad_Ficheros';
insert into sysModule (ModuleName, ObjectName, ObjectFilter, Path) values ('crm_Oportunidad_Ficheros', '#object#', '#where#', '~/Oportunidades/{IdOportunidad}');

-- The objects' process settings (ObjectSettings): a row's description ({Column} markers), the processes run
-- before and after an insert, update and delete, the chains that hold the step itself, and how the step runs.
alter table sysObject add column if not exists Description text,
    add column if not exists BeforeInsert text, add column if not exists AfterInsert text,
    add column if not exists BeforeUpdate text, add column if not exists AfterUpdate text,
    add column if not exists BeforeDelete text, add column if not exists AfterDelete text,
    add column if not exists InsertProcessName text, add column if not exists UpdateProcessName text,
    add column if not exists DeleteProcessName text,
    add column if not exists InsertType int not null default 0, add column if not exists UpdateType int not null default 0;

-- DocumentManager's own storage (Mode 'obrivia'; OBRIVIA.Constants' document names): an object's document
-- settings, the extensions it accepts ('|'-separated, '.*' for all), the categories, the stored files (Path:
-- under the documents folder ~/Documents) and each file's records (a file may hang on several).
drop view if exists sysDocReferenceView;
drop table if exists sysDocReference, sysDocument, sysDocCategory, sysDocObjectConfig, sysDocExtension;

create table sysDocExtension (
    ExtensionId text collate ci primary key,
    Extensions text not null
);

create table sysDocCategory (
    CategoryId int primary key,
    Category text not null
);

create table sysDocObjectConfig (
    ObjectName text collate ci primary key,
    Mode text not null default 'obrivia',
    KeyField text not null,
    ERPObjectName text,
    ExtensionOnName boolean not null default true,
    MaxSizeMB int,
    RootPath text not null,
    FolderPerObject boolean not null default true,
    DefaultCategoryId text,
    CategoryFilter text,
    ExtensionId text references sysDocExtension,
    -- which document types (FileSystem, I: base64, Cloud...) each action (True: on disk, DropBox) may store
    FileSystemTrue boolean not null default true,
    ITrue boolean not null default true,
    CloudDropBox boolean not null default false,
    DropboxFolderCreate boolean not null default false, DropboxFolderLink boolean not null default false,
    DropboxFileCreate boolean not null default false, DropboxFileLink boolean not null default false,
    DriveFolderCreate boolean not null default false, DriveFolderLink boolean not null default false,
    DriveFileCreate boolean not null default false, DriveFileLink boolean not null default false,
    DiskFolderCreate boolean not null default true, DiskFolderLink boolean not null default true,
    DiskFileCreate boolean not null default true, DiskFileLink boolean not null default true
);

create table sysDocument (
    DocGuid text primary key default gen_random_uuid()::text,
    DocumentName text not null,
    Extension text,
    DocumentType text,
    Description text,
    CategoryId int references sysDocCategory,
    Path text,
    Link text,
    CloudId text,
    InProgress boolean not null default false,
    Origin text,
    IconClass text not null default 'fa fa-file-o',
    CreationDate timestamp not null default now()
);

create table sysDocReference (
    DocGuid text not null references sysDocument on delete cascade,
    ObjectName text collate ci not null,
    ObjectId text not null,
    primary key (DocGuid, ObjectName, ObjectId)
);

create view sysDocReferenceView as
select r.DocGuid, r.ObjectName, r.ObjectId, d.DocumentName, d.Extension, d.DocumentType, d.Description, d.CategoryId,
       c.Category, d.Path, d.Link, d.InProgress, d.Origin, d.IconClass, d.CreationDate
from sysDocReference r join sysDocument d on d.DocGuid = r.DocGuid left join sysDocCategory c on c.CategoryId = d.CategoryId;

-- The upload (DocumentManager.SetDocumentFLX): stores the file's row and hangs it on the record; answers its row.
create function sysDocUploadFile(DocumentName text, Extension text, ObjectName text, DocumentType text, ObjectId text,
    RootPath text, Path text, InProgress boolean, CloudId text, CategoryId text)
returns setof sysDocReferenceView language plpgsql as $$
declare
    guid text;
begin
    insert into sysDocument (DocumentName, Extension, DocumentType, CategoryId, Path, Link, CloudId, InProgress, Origin)
    values ($1, $2, $4, nullif($10, '')::int, $6, $7, $9, coalesce($8, false), $3)
    returning DocGuid into guid;
    insert into sysDocReference (DocGuid, ObjectName, ObjectId) values (guid, $3, $5);
    return query select * from sysDocReferenceView v where v.DocGuid = guid and v.ObjectName = $3 and v.ObjectId = $5;
end $$;

-- The last chunk of an upload has arrived (DocumentManager.AppendToDocument).
create function sysDocRefreshDocument(DocGuid text) returns void language sql as $$
    update sysDocument set InProgress = false where sysDocument.DocGuid = $1;
$$;

delete from sysObject where ObjectName in ('sysDocObjectConfig', 'sysDocReference', 'sysDocReferenceView', 'sysDocument');
insert into sysObject (ObjectName, TableName, KeyFields) values
    ('sysDocObjectConfig', 'sysDocObjectConfig', 'ObjectName'),
    ('sysDocReference', 'sysDocReference', 'DocGuid,ObjectName,ObjectId'),
    ('sysDocReferenceView', 'sysDocReferenceView', 'DocGuid,ObjectName,ObjectId'),
    ('sysDocument', 'sysDocument', 'DocGuid');
insert into sysObjectRight (ObjectName, RoleId, CanInsert, CanUpdate, CanDelete) values
    ('sysDocObjectConfig', 2, false, false, false),
    ('sysDocReference', 2, true, true, true),
    ('sysDocReferenceView', 2, false, false, false),
    ('sysDocument', 2, true, true, true);

insert into sysDocExtension (ExtensionId, Extensions) values
    ('all', '.*'),
    ('office', '.pdf|.txt|.doc|.docx|.xls|.xlsx|.png|.jpg|.zip');
insert into sysDocCategory (CategoryId, Category) values (1, 'General'), (2, 'Contratos'), (3, 'Facturas');
-- An opportunity's documents: office files up to 5 MB, in ~/Documents/Oportunidades/{IdOportunidad}/.
insert into sysDocObjectConfig (ObjectName, KeyField, MaxSizeMB, RootPath, DefaultCategoryId, ExtensionId)
values ('crm_Oportunidad', 'IdOportunidad', 5, '~/Oportunidades', '1', 'office');

-- Chatter (OBRIVIA.UI Chatter.cs): which objects have messages (SConfiguration_L: the key column, whether users may be
-- mentioned and mailed, the mention candidates' object and columns), the messages (the view adds each one's author,
-- avatar and count of attachments, which DocumentManager keeps under the object TelnovikInternal_Message), the
-- chatter entries and notifications of mentions, and the mail template ({title}, {description_one}, {msg},
-- {chatter}, {action}; its images by cid).
drop view if exists TelnovikInternal_Message, TelnovikInternal_Users;
drop table if exists SConfiguration_L, TelnovikInternal_MessageData, TelnovikInternal_GenericChatterNotification,
    TelnovikInternal_GenericChatter, TelnovikInternal_Setting;

create table SConfiguration_L (
    ObjectName text collate ci primary key,
    PK text not null,
    AllowMenUsers boolean not null default false,
    AllowMentEmails boolean not null default false,
    CustomFieldItemDescriptionWithoutTags text,
    MentDataSource text,
    MentMapping text,
    MentCustomOptions text
);

create table TelnovikInternal_MessageData (
    id uuid primary key,
    DestinationObjectName text collate ci,
    DestinationObjectId text,
    DestinationParentMessage uuid references TelnovikInternal_MessageData on delete cascade,
    ParentMessage uuid,
    UserOwner int,
    LoginOwner text,
    InsertionDate timestamp not null default now(),
    Content text,
    ContentMarked text
);

create view TelnovikInternal_Message as
select m.*, (select u.UserName from sysUser u where u.UserId = m.UserOwner) as InternalAuthor, null::text as InternalAvatar,
       (select count(*) from sysDocReference r where r.ObjectName = 'TelnovikInternal_Message' and r.ObjectId = m.id::text)::int as AttachmentsCount
from TelnovikInternal_MessageData m;

create view TelnovikInternal_Users as
select UserId::text as id, UserName as Name, Email, null::text as Avatar from sysUser;

create table TelnovikInternal_GenericChatter (
    MessageId text primary key,
    CustomFieldItemDescriptionWithoutTags text,
    Content text,
    CreationDate timestamp,
    ExpirationDate timestamp,
    Icon text,
    Status int,
    StatusDate timestamp,
    DestinationUser text,
    DestinationObjectName text,
    DestinationTableId text,
    DestinationChatterMessage text,
    DestinationNotificationMessage text,
    Defaults text
);

create table TelnovikInternal_GenericChatterNotification (
    MessageId text not null references TelnovikInternal_GenericChatter on delete cascade,
    UserTo text not null,
    primary key (MessageId, UserTo)
);

create table TelnovikInternal_Setting (
    ItemId text primary key,
    ItemValue text
);

delete from sysObject where ObjectName in ('SConfiguration', 'TelnovikInternal_Message', 'TelnovikInternal_Users', 'TelnovikInternal_GenericChatter', 'TelnovikInternal_GenericChatterNotification');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField) values
    ('SConfiguration', 'SConfiguration_L', 'ObjectName', null),
    ('TelnovikInternal_Message', 'TelnovikInternal_Message', 'id', 'id'),
    ('TelnovikInternal_Users', 'TelnovikInternal_Users', 'id', null),
    ('TelnovikInternal_GenericChatter', 'TelnovikInternal_GenericChatter', 'MessageId', null),
    ('TelnovikInternal_GenericChatterNotification', 'TelnovikInternal_GenericChatterNotification', 'MessageId,UserTo', null);
insert into sysObjectRight (ObjectName, RoleId, CanInsert, CanUpdate, CanDelete) values
    ('SConfiguration', 2, false, false, false),
    ('TelnovikInternal_Message', 2, true, true, true),
    ('TelnovikInternal_Users', 2, false, false, false),
    ('TelnovikInternal_GenericChatter', 2, true, false, false),
    ('TelnovikInternal_GenericChatterNotification', 2, true, false, false);

insert into TelnovikInternal_Setting (ItemId, ItemValue) values
    ('MessageTemplate', '<h3>{title}</h3><p><img src="cid:avatar_img"> {description_one}</p><blockquote>{msg}</blockquote><p>{chatter} {action}</p>'),
    ('Telnovik_ToChatterImg', '~/Images/Icons/ToChatter.png');
-- Messages on opportunities, users mentioned and mailed; a message's attachments in ~/Documents/Chatter/{id}/.
insert into SConfiguration_L (ObjectName, PK, AllowMenUsers, AllowMentEmails, CustomFieldItemDescriptionWithoutTags, MentDataSource, MentMapping)
values ('crm_Oportunidad', 'IdOportunidad', true, true, 'Descrip', 'TelnovikInternal_Users', 'id,Name,Email,Avatar');
insert into sysDocObjectConfig (ObjectName, KeyField, MaxSizeMB, RootPath, ExtensionId)
values ('TelnovikInternal_Message', 'id', 10, '~/Chatter', 'all');
