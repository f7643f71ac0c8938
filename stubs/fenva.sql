-- The company's database for the SQL Server stand-in (SQLite).
CREATE TABLE Version (nomArchivo TEXT, fecha DATETIME, source TEXT);
INSERT INTO Version VALUES ('ayuda.txt', '2026-03-01 08:30:00', 'http://updates.vendor.example/update/900123456/ayuda.txt');
INSERT INTO Version VALUES ('reportes.sh', '2026-05-20 17:45:00', 'http://updates.vendor.example/update/900123456/reportes.sh');
CREATE TABLE Bitacora (id INTEGER PRIMARY KEY, creado DATETIME DEFAULT CURRENT_TIMESTAMP);
