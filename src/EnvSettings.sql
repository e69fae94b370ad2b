-- The environment database EnvSettings.mdb (Costanti.EnvDBName), a SQLite file that the build
-- makes next to the program. Export_Field_Mapping gives, for the "VRshapeFileName" export, each
-- field of the joined burnt areas (Layer_Table: the temporary feature class BurntAreas_History)
-- and its name in the shapefile, of at most 10 characters.
CREATE TABLE Export_Field_Mapping (ExportType VARCHAR(50), Layer_Table VARCHAR(100), Field_Name_Inp VARCHAR(64), Field_Name_out VARCHAR(10), "Order" INTEGER);
INSERT INTO Export_Field_Mapping VALUES
    ('VRshapeFileName', 'BurntAreas_History', 'ID', 'ID', 1),
    ('VRshapeFileName', 'BurntAreas_History', 'YearSeason', 'YEARSEASON', 2),
    ('VRshapeFileName', 'BurntAreas_History', 'TOTAREABURNT_HA', 'AREA_HA', 3),
    ('VRshapeFileName', 'BurntAreas_History', 'OTHERNATURALLAND', 'OTHNATLAND', 4),
    ('VRshapeFileName', 'BurntAreas_History', 'AGRICULTURE', 'AGRICULT', 5),
    ('VRshapeFileName', 'BurntAreas_History', 'ARTIFICIALSURFACE', 'ARTIFSURF', 6),
    ('VRshapeFileName', 'BurntAreas_History', 'OTHERLANDCOVER', 'OTHLANDCOV', 7),
    ('VRshapeFileName', 'BurntAreas_History', 'BROADLEAVEDFOREST', 'BROADLEAF', 8),
    ('VRshapeFileName', 'BurntAreas_History', 'CONIFEROUSFOREST', 'CONIFER', 9),
    ('VRshapeFileName', 'BurntAreas_History', 'MIXEDFOREST', 'MIXEDFOR', 10),
    ('VRshapeFileName', 'BurntAreas_History', 'SCLEROPHYLLOUSVEGET', 'SCLEROPH', 11),
    ('VRshapeFileName', 'BurntAreas_History', 'TRANSITIONALVEGET', 'TRANSVEG', 12),
    ('VRshapeFileName', 'BurntAreas_History', 'PERCAREANAT2K', 'AREANAT2K', 13);
