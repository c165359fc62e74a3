CREATE TABLE IF NOT EXISTS statsApp (date INTEGER, file TEXT, seconds INTEGER, user TEXT, UNIQUE (date, file, user));
CREATE TABLE IF NOT EXISTS statsAppStrict (date INTEGER, file TEXT, seconds INTEGER, user TEXT, UNIQUE (date, file, user));
CREATE TABLE IF NOT EXISTS statsTitle (date INTEGER, title TEXT, seconds INTEGER, user TEXT, UNIQUE (date, title, user));
CREATE TABLE IF NOT EXISTS statsTitleStrict (date INTEGER, title TEXT, seconds INTEGER, user TEXT, UNIQUE (date, title, user));
