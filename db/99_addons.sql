-- The installed add-ons (OBRIVIA.UI AddonMarket.cs): Modules gives each module's installed Version.
alter table Modules add column if not exists Version text;
