-- Stand-in for the fire database server firedb.example (Oracle, with its geodatabase): one SQLite
-- file, "Database Connections/Connection to firedb.example.sde" under the folder the program runs
-- from, read by the OleDb stand-in (schema RDAPRD) and by the GIS stand-in's SDE workspace:
--   sqlite3 "Database Connections/Connection to firedb.example.sde" < firedb.sql
-- Sample burnt areas over the seasons 2023 and 2024; the percentages of one area hold a null.
CREATE TABLE rob_BurntAreas_History (ID INTEGER, YearSeason INTEGER, SHAPE TEXT);
INSERT INTO rob_BurntAreas_History VALUES
    (1, 2023, 'POLYGON ((1000 1000, 1000 1800, 2000 1800, 2000 1000, 1000 1000))'),
    (2, 2023, 'POLYGON ((3000 1000, 3000 2000, 4200 2000, 4200 1000, 3000 1000))'),
    (3, 2024, 'POLYGON ((5000 5000, 5000 5500, 6000 5500, 5000 5000))');
CREATE TABLE rob_Stats_CORINE_NAT2K_History (ID INTEGER, TOTAREABURNT_HA DOUBLE,
    OTHERNATURALLAND DOUBLE, AGRICULTURE DOUBLE, ARTIFICIALSURFACE DOUBLE, OTHERLANDCOVER DOUBLE,
    BROADLEAVEDFOREST DOUBLE, CONIFEROUSFOREST DOUBLE, MIXEDFOREST DOUBLE,
    SCLEROPHYLLOUSVEGET DOUBLE, TRANSITIONALVEGET DOUBLE, PERCAREANAT2K DOUBLE);
INSERT INTO rob_Stats_CORINE_NAT2K_History VALUES
    (1, 80, 10, 20, 5, 5, 25, 15, 10, 5, 5, 40),
    (2, 120, 30, NULL, 0, 10, 20, 10, 10, 10, 10, 50),
    (3, 25, 40, 20, 0, 0, 0, 0, 0, 20, 20, 100);
