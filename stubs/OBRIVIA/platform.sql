-- Stand-in for the OBRIVIA platform's own tables (the maker's framework, not to be had): its
-- users, read by UserSecurity, and their rights on tables, read by EntityObject.Can*.
CREATE TABLE IF NOT EXISTS sUsers (
    UserId text PRIMARY KEY,
    UserName text UNIQUE NOT NULL,
    FirstName text,
    LastName text,
    Email text
);

CREATE TABLE IF NOT EXISTS sRights (
    UserId text NOT NULL REFERENCES sUsers,
    TableName text NOT NULL,
    CanInsert boolean NOT NULL DEFAULT false,
    CanUpdate boolean NOT NULL DEFAULT false,
    CanDelete boolean NOT NULL DEFAULT false,
    PRIMARY KEY (UserId, TableName)
);
