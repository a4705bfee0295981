-- Sample run data for the stand-ins (SQLite, applied with sqlite3 to the stand-in's database file):
-- one reader served by stubs/LlrpReader at 127.0.0.1, and one with no reader behind it.
INSERT OR REPLACE INTO Readers (SerialNumber, ReaderName, IPAddress, MACAddress, License, Enabled) VALUES
    ('370-17-01-0001', 'Dock door 1', '127.0.0.1', '00:16:25:01:00:01', NULL, 1),
    ('370-17-01-0002', 'Dock door 2', '127.0.0.2', '00:16:25:01:00:02', NULL, 0);
INSERT OR REPLACE INTO AntennaConfigurations (ReaderId, AntennaNumber, TxPower_dBm, RxSens_dBm, LocationName, Enabled) VALUES
    ('370-17-01-0001', 1, 25.0, -70, 'Dock 1 inbound', 1),
    ('370-17-01-0001', 2, 25.0, -70, 'Dock 1 outbound', 1),
    ('370-17-01-0002', 1, 20.0, -60, 'Dock 2', 1);
