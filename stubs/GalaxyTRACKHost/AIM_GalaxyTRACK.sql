-- The stand-in host database AIM_GalaxyTRACK: the part detail, colour and process-code tables the
-- program copies to its local database, and the paint table the web service reads. A few sample rows.
CREATE TABLE PartDetail (FromPart nvarchar(50), ToPart nvarchar(50), Description nvarchar(100), ProcessCode int, ColorCode int, Status int, Timestamp datetime, Image varbinary);
CREATE TABLE Colors (ColorCode int, ColorDesc nvarchar(100), ColorShortDesc nvarchar(20));
CREATE TABLE ProcessCodes (ProcessCode int, ProcessDesc nvarchar(100), ProcessShortDesc nvarchar(20));
CREATE TABLE PaintedMaster (RecordId int, PartNbrRouting int, PartNbrPainted int, ColorCode int, Status int);

INSERT INTO PartDetail VALUES ('4711', '4711100', 'Front bumper, routed', 1, 0, 1, '2024-01-15 08:00:00', NULL);
INSERT INTO PartDetail VALUES ('4711', '4711200', 'Front bumper, painted red', 2, 12, 1, '2024-01-15 08:00:00', NULL);
INSERT INTO PartDetail VALUES ('5820', '5820100', 'Rear bumper, routed', 1, 0, 1, '2024-02-01 08:00:00', NULL);
INSERT INTO Colors VALUES (12, 'Flame Red', 'RED');
INSERT INTO Colors VALUES (31, 'Arctic White', 'WHT');
INSERT INTO ProcessCodes VALUES (0, 'Raw molded part', 'RAW');
INSERT INTO ProcessCodes VALUES (1, 'Routed', 'RTD');
INSERT INTO ProcessCodes VALUES (2, 'Painted', 'PNT');
INSERT INTO PaintedMaster VALUES (1, 4711100, 4711200, 12, 1);
INSERT INTO PaintedMaster VALUES (2, 5820100, 5820200, 31, 1);
