-- Recognition images (OBRIVIA.UI ImageRecognitionManager.cs): which objects keep face images (DSYS_OBJECTS: the owner's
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

-- A record's image gallery (OBRIVIA.UI ImageManager.cs), in its own storage (GENENTITY.TypeTable 'entity'): which objects
-- have images (TableTy: the object's key column; ImgMainPath: the folder in the images folder, with a sub-folder
-- per record when limImageDir; imgext: the accepted extensions '|'-separated or '*'; limImagesSize in MB; the
-- default class; mantenerExtImage: downloads keep the extension), the image classes, the images, and the
-- procedures that add one (next in order, the first one main) and remove one.
drop table if exists GENIMAGEFLX, GENIMAGECLASSFLX, GENENTITY;
drop function if exists InsertFLeXYImage, GetRecordToDeleteSeg;

create table GENENTITY (
    EntityName text collate ci primary key,
    TypeTable text not null default 'entity',
    TableTy text not null,
    ImgMainPath text not null,
    imgext text not null,
    limImagesSize int,
    limImageDir boolean not null default true,
    ImageDefaultClass uuid,
    mantenerExtImage boolean not null default true
);

create table GENIMAGECLASSFLX (
    ImageClassId uuid primary key,
    Descrip text not null
);

create table GENIMAGEFLX (
    ImageId uuid primary key default gen_random_uuid(),
    ObjectName text collate ci not null,
    ObjectId text not null,
    Name text,
    descrip text,
    ImagePath text not null,
    ImageClassId uuid references GENIMAGECLASSFLX,
    MainImage boolean not null default false,
    OrderNumber int not null default 0,
    CreationDate timestamp
);

create function InsertFLeXYImage(ObjectName text, ObjectId text, Name text, descrip text, ImagePath text, ImageClassId text, CreationDate text)
returns setof GENIMAGEFLX language sql as $$
    insert into GENIMAGEFLX (ObjectName, ObjectId, Name, descrip, ImagePath, ImageClassId, MainImage, OrderNumber, CreationDate)
    select $1, $2, $3, $4, $5, $6::uuid, count(*) = 0, coalesce(max(i.OrderNumber), 0) + 1, $7::timestamp
    from GENIMAGEFLX i where i.ObjectName = $1 and i.ObjectId = $2
    returning *;
$$;

-- A record keeps one main image: making one main clears the others of its record.
create function genimageflx_one_main() returns trigger language plpgsql as $$
begin
    update GENIMAGEFLX set MainImage = false where ObjectName = new.ObjectName and ObjectId = new.ObjectId and ImageId <> new.ImageId and MainImage;
    return null;
end $$;
create trigger genimageflx_one_main after insert or update of MainImage on GENIMAGEFLX for each row when (new.MainImage) execute function genimageflx_one_main();

create function GetRecordToDeleteSeg(ImageId uuid) returns table (ImageId uuid) language sql as $$
    delete from GENIMAGEFLX i where i.ImageId = $1 returning i.ImageId;
$$;

delete from sysObject where ObjectName in ('GENENTITY', 'GENIMAGEFLX', 'GENIMAGEFLXCollection');
insert into sysObject (ObjectName, TableName, KeyFields, IsCollection, DefaultChild) values
    ('GENENTITY', 'GENENTITY', 'EntityName', false, null),
    ('GENIMAGEFLX', 'GENIMAGEFLX', 'ImageId', false, null),
    ('GENIMAGEFLXCollection', 'GENIMAGEFLX', 'ImageId', true, 'GENIMAGEFLX');
insert into sysObjectRight (ObjectName, RoleId, CanInsert, CanUpdate, CanDelete) values
    ('GENENTITY', 2, false, false, false), ('GENIMAGEFLX', 2, true, true, true), ('GENIMAGEFLXCollection', 2, true, true, true);

insert into GENIMAGECLASSFLX (ImageClassId, Descrip) values
    ('00000000-0000-0000-0000-000000000001', 'Fotos'), ('00000000-0000-0000-0000-000000000002', 'Planos'), ('00000000-0000-0000-0000-000000000004', 'General');
-- An opportunity's pictures: png or jpg up to 5 MB, in Oportunidades/{IdOportunidad}/ of the images folder.
insert into GENENTITY (EntityName, TableTy, ImgMainPath, imgext, limImagesSize, ImageDefaultClass)
values ('crm_Oportunidad', 'IdOportunidad', 'Oportunidades', '.png|.jpg', 5, '00000000-0000-0000-0000-000000000001');
