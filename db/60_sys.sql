-- SysProcess's jobs (OBRIVIA.Processes): the Settings object, whose MaintenanceDate row
-- ToggleMaintenanceMode sets (null: maintenance off), and the processes.

delete from Settings where SettingName = 'MaintenanceDate';
insert into Settings (SettingName, SettingValue) values ('MaintenanceDate', null);

delete from sysObject where ObjectName = 'Settings';
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values ('Settings', 'Settings', 'SettingName', 'ConfConnectionString');

delete from sysProcess where ProcessName in ('sysToggleMaintenanceMode', 'sysRefreshScreen');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysToggleMaintenanceMode', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ToggleMaintenanceMode'),
    ('sysRefreshScreen', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'RefreshScreen');
