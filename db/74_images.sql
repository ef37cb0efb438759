-- Recognition images (002 ImageRecognitionManager.cs): which objects keep face images (DSYS_OBJECTS: the owner's
-- table, whose key column is ID, and the size limit in MB), each object's image class (DSYS_IMAGES_CLASSES: the
-- folder under ~/Images, the accepted types '|'-separated or '*.*'), the images with their face encoding and last
-- error, and the procedures that add and remove one. The encoding is made by the process
-- ImageRecognition_GenerateFaceEncodings, a plain stand-in (stubs/ImageRecognition).
drop view if exists V_DSYS_IMAGES_FOR_OBJECT, V_DSYS_IMAGE_CLASSES_FOR_OBJECT, DSYS_USERS;
drop table if exists DSYS_IMAGES, DSYS_IMAGES_CLASSES, DSYS_OBJECTS;
drop function if exists "SP_Image@I", "SP_Image@D";

create table DSYS_OBJECTS (
    DSYS_OBJECTS text collate ci primary key,
    DSYS_CREATEOBJECTS text not null,
    MAX_SIZE int
);

create table DSYS_IMAGES_CLASSES (
    DSYS_IMAGES_CLASSES text collate ci primary key,
    IMAGE_CLASS_DEFAULT_PATH text not null,
    FILE_TYPES text not null
);

create table DSYS_IMAGES (
    IDENTIFIER uuid primary key default gen_random_uuid(),
    DSYS_OBJECTS text collate ci not null,
    ID_OBJECT text not null,
    IMG_Name text,
    IMG_PATH text not null,
    NUMBER_ORDER int not null default 0,
    Face_encoding text,
    IMG_ERROR_LAST text
);

create view V_DSYS_IMAGES_FOR_OBJECT as select IDENTIFIER as ID, * from DSYS_IMAGES;
create view V_DSYS_IMAGE_CLASSES_FOR_OBJECT as select DSYS_IMAGES_CLASSES as DSYS_OBJECTS, FILE_TYPES from DSYS_IMAGES_CLASSES;
-- The users, whose faces identify them.
create view DSYS_USERS as select UserId::text as ID, UserName, Email from sysUser;

create function "SP_Image@I"(DSYS_OBJECTS text, ID_OBJECT text, IMG_Name text, IMG_PATH text)
returns setof DSYS_IMAGES language sql as $$
    insert into DSYS_IMAGES (DSYS_OBJECTS, ID_OBJECT, IMG_Name, IMG_PATH, NUMBER_ORDER)
    values ($1, $2, $3, $4, (select coalesce(max(i.NUMBER_ORDER), 0) + 1 from DSYS_IMAGES i where i.DSYS_OBJECTS = $1 and i.ID_OBJECT = $2))
    returning *;
$$;

create function "SP_Image@D"(IDENTIFIER uuid) returns table (IDENTIFIER uuid) language sql as $$
    delete from DSYS_IMAGES i where i.IDENTIFIER = $1 returning i.IDENTIFIER;
$$;

delete from sysObject where ObjectName in ('DSYS_OBJECTS', 'DSYS_IMAGES@I', 'V_DSYS_IMAGES_FOR_OBJECT', 'DSYS_USERS');
insert into sysObject (ObjectName, TableName, KeyFields) values
    ('DSYS_OBJECTS', 'DSYS_OBJECTS', 'DSYS_OBJECTS'),
    ('DSYS_IMAGES@I', 'DSYS_IMAGES', 'IDENTIFIER'),
    ('V_DSYS_IMAGES_FOR_OBJECT', 'V_DSYS_IMAGES_FOR_OBJECT', 'IDENTIFIER'),
    ('DSYS_USERS', 'DSYS_USERS', 'ID');
insert into sysObjectRight (ObjectName, RoleId, CanInsert, CanUpdate, CanDelete) values
    ('DSYS_OBJECTS', 2, false, false, false), ('DSYS_IMAGES@I', 2, true, true, true),
    ('V_DSYS_IMAGES_FOR_OBJECT', 2, false, false, true), ('DSYS_USERS', 2, false, false, false);

delete from sysProcess where ProcessName = 'ImageRecognition_GenerateFaceEncodings';
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName)
values ('ImageRecognition_GenerateFaceEncodings', 'OBRIVIA.Stubs', 'OBRIVIA.Stubs.ImageRecognition.FaceEncodings', 'GenerateFaceEncodings');

-- Users' face images: png or jpg up to 2 MB, in Faces/{ID}/ of the images folder (setting ImagesPath).
insert into DSYS_OBJECTS (DSYS_OBJECTS, DSYS_CREATEOBJECTS, MAX_SIZE) values ('DSYS_USERS', 'DSYS_USERS', 2);
insert into DSYS_IMAGES_CLASSES (DSYS_IMAGES_CLASSES, IMAGE_CLASS_DEFAULT_PATH, FILE_TYPES) values ('DSYS_USERS', 'Faces', '.png|.jpg');
