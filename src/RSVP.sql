CREATE TABLE dbo.RSVP (
    ID int NOT NULL PRIMARY KEY,
    Name varchar(50),
    Address varchar(50),
    City varchar(50),
    Comments varchar(512),
    NumberAttending int,
    RSVPDate datetime
)
