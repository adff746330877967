-- The WGRData database: the nodes' settings, their current readings, the readings' history
-- and the excursion status, with a few sample rows.
CREATE TABLE NodeSettings (NodeID int PRIMARY KEY, NodeName nvarchar(50), NodeDetail nvarchar(50), NodeConfigDetail nvarchar(255), MinValue float, MaxValue float, [Precision] int);
CREATE TABLE Readings_Current (NodeID int PRIMARY KEY, TimeStamp datetime, Reading float, Errors nvarchar(10), Below_LCL nvarchar(5), Above_UCL nvarchar(5));
CREATE TABLE Readings_EngValue (NodeID int, TimeStamp datetime, Reading float);
CREATE TABLE ExcursionDetect (Status nvarchar(5));

INSERT INTO NodeSettings VALUES
 (1, 'Boiler Temp', 'ANALOG', 'EnableVerify=True', 0, 500, -1),
 (2, 'Tank Level', 'ANALOG', '', 0, 10, -1),
 (3, 'Line Pressure', 'ANALOG', '', 0, 100, 2),
 (4, 'Flow Rate', 'ANALOG', '', 0, 2000, -1),
 (5, 'Door Closed', 'BINARY-T/F', '', 0, 1, 0),
 (6, 'Pump', 'BINARY-O/O', '', 0, 1, 0),
 (7, 'Heater', 'BINARY-A/I', '', 0, 1, 0),
 (8, 'Spare Input', 'ANALOG', '', 0, 1, -1);

INSERT INTO Readings_Current VALUES
 (1, CURRENT_TIMESTAMP, 212.46, '', 'FALSE', 'FALSE'),
 (2, CURRENT_TIMESTAMP, 1.2, '', 'TRUE', 'FALSE'),
 (3, CURRENT_TIMESTAMP, 87.654, '', 'FALSE', 'TRUE'),
 (4, CURRENT_TIMESTAMP, 1234.5, 'ERROR', 'FALSE', 'FALSE'),
 (5, CURRENT_TIMESTAMP, 1, '', 'FALSE', 'FALSE'),
 (6, CURRENT_TIMESTAMP, 0, '', 'FALSE', 'FALSE'),
 (7, CURRENT_TIMESTAMP, 1, '', 'FALSE', 'FALSE');

INSERT INTO Readings_EngValue VALUES
 (1, CURRENT_TIMESTAMP, 212.46),
 (1, CURRENT_TIMESTAMP, 212.46),
 (2, CURRENT_TIMESTAMP, 1.1),
 (2, CURRENT_TIMESTAMP, 1.2);

INSERT INTO ExcursionDetect VALUES ('FALSE');
