CREATE TABLE IF NOT EXISTS stats (date INTEGER, domain TEXT, seconds INTEGER, user TEXT, UNIQUE (date, domain, user));
CREATE TABLE IF NOT EXISTS statsStrict (date INTEGER, domain TEXT, seconds INTEGER, user TEXT, UNIQUE (date, domain, user));
CREATE TABLE IF NOT EXISTS statsTitle (date INTEGER, title TEXT, seconds INTEGER, user TEXT, UNIQUE (date, title, user));
CREATE TABLE IF NOT EXISTS statsTitleStrict (date INTEGER, title TEXT, seconds INTEGER, user TEXT, UNIQUE (date, title, user));
CREATE TABLE IF NOT EXISTS statsBlocked (date INTEGER, domain TEXT, user TEXT, UNIQUE (date, domain, user));
