-- The site's database (App_Data/Database1.sqlite), made from this file when it is missing.
CREATE TABLE AdmLogin (Id INTEGER PRIMARY KEY AUTOINCREMENT, UserNameA TEXT, PasswordA TEXT);
CREATE TABLE StdLogin (Id INTEGER PRIMARY KEY AUTOINCREMENT, UserNameS TEXT, PasswordS TEXT);
CREATE TABLE StdRecord (Id INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT, FName TEXT, Phone TEXT, Email TEXT,
                        StdLoginId INTEGER REFERENCES StdLogin(Id));
