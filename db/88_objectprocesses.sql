-- OBRIVIA.Processes' object processes (OBRIVIA.ObjectProcesses): the IP lockout rows that
-- IPLockout inserts, updates and deletes (an address, its failed sign-in attempts and the time its
-- lockout ends), their object and the processes.

drop table if exists sysIPLockout;
create table sysIPLockout (
    IPAddress text primary key,
    FailedAttempts int not null default 0,
    LockedUntil timestamp
);

delete from sysObject where ObjectName = 'sysIPLockout';
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values ('sysIPLockout', 'sysIPLockout', 'IPAddress', 'ConfConnectionString');

delete from sysProcess where ProcessName in ('sysInsertIPLockout', 'sysUpdateIPLockout', 'sysDeleteIPLockout');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysInsertIPLockout', 'OBRIVIA.Processes', 'OBRIVIA.ObjectProcesses.IPLockout', 'InsertIPLockout'),
    ('sysUpdateIPLockout', 'OBRIVIA.Processes', 'OBRIVIA.ObjectProcesses.IPLockout', 'UpdateIPLockout'),
    ('sysDeleteIPLockout', 'OBRIVIA.Processes', 'OBRIVIA.ObjectProcesses.IPLockout', 'DeleteIPLockout');
