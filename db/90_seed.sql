-- Seed rows: an administrator (who may also design the application) and a plain user.
insert into sysUser (UserName, Email, Reference, IsAdministrator, IsDesigner, RoleId, RoleName)
values ('admin', 'admin@localhost', 'ADMIN', true, true, 1, 'Administrators'),
       ('user', 'user@localhost', 'USER', false, false, 2, 'Users');

insert into Settings (SettingName, SettingValue) values ('GoogleIntegration', 'False'), ('OfficeIntegration', 'False');
