-- The installed add-ons (002 AddonMarket.cs): Modules gives each module's installed Version.
alter table Modules add column if not exists Version text;
