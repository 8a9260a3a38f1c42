-- The API stand-in's messages; NoViews is the number of views left, the next one included.
CREATE TABLE SelfDestruct (SelfDestructID INTEGER PRIMARY KEY, Message TEXT, FromUserID TEXT, FromFirstName TEXT, FromSurname TEXT,
    ToEmailAddress TEXT, PasswordID INTEGER, PasswordListID INTEGER, NoViews INTEGER);
