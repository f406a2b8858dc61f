CREATE TABLE tbl_GeoAddresses (
    AddressID int NOT NULL PRIMARY KEY,
    STREET varchar(100),
    CITY varchar(50),
    STATE varchar(2),
    ZIP varchar(10),
    Geo_Lat varchar(20),
    Geo_Long varchar(20),
    GeoAddressUsed varchar(200),
    GeoAddedDate datetime
);
