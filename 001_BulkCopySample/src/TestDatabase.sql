-- The tables that TestDatabase.sdf held, for the stand-in database server (stubs/start-db.sh).
CREATE DATABASE IF NOT EXISTS TestDatabase;
CREATE TABLE IF NOT EXISTS TestDatabase.TestData (
    Id INT AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(100),
    DateCreated DATETIME,
    Value FLOAT(53)
);
