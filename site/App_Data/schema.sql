CREATE TABLE UserAccounts (UserID INTEGER PRIMARY KEY, UserName TEXT, FirstName TEXT, Surname TEXT, EmailAddress TEXT);
CREATE TABLE SystemSettings (BuildNo TEXT, SAMLCertificate TEXT, SAMLCertType TEXT);
