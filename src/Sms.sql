CREATE TABLE Sms (
    Id INTEGER PRIMARY KEY,
    Type TINYINT,
    Number NVARCHAR(20),
    Text NTEXT NOT NULL,
    Inserted DATETIME,
    TimeStamp DATETIME,
    ReferenceId INT NULL,
    SendStatus TINYINT NULL,
    UNIQUE (Type, Number, TimeStamp, Text)
);
