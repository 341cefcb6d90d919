-- The tables that engine.sdf held, for the stand-in database server (stubs/start-db.sh).
CREATE DATABASE IF NOT EXISTS engine;
CREATE TABLE IF NOT EXISTS engine.import_et (
    PIXEL_ID INT,
    DATE_DT DATETIME,
    POTENTIAL FLOAT(53),
    REFERENCE FLOAT(53),
    SOLAR FLOAT(53),
    MAX_HUMIDITY FLOAT(53),
    MIN_HUMIDITY FLOAT(53),
    MAX_TEMPERATURE FLOAT(53),
    MIN_TEMPERATURE FLOAT(53),
    WIND FLOAT(53)
);
CREATE TABLE IF NOT EXISTS engine.tblETData (
    Pixel INT NOT NULL,
    Dates DATETIME NOT NULL,
    ET FLOAT(53),
    PRIMARY KEY (Pixel, Dates)
);
