-- The feed modules (OBRIVIA.UI Rss.cs, SQLFeed.cs): Path is the feed's address (Rss), TransformFilePath an XSLT
-- file of the application that turns the XML into HTML, Params its parameters ("name=value name=value").
alter table sysModule add column if not exists Path text, add column if not exists TransformFilePath text, add column if not exists Params text;
