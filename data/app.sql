-- The application database (getcon.GetConn: <database>\Database\Data\ahivi2012.s3db).
CREATE TABLE dmstt (RecNumber INTEGER);
INSERT INTO dmstt (RecNumber) VALUES (0);
CREATE TABLE dmkh (ma_kh TEXT PRIMARY KEY, ten_kh TEXT);
INSERT INTO dmkh (ma_kh, ten_kh) VALUES ('KH01', 'Công ty An Phát'), ('KH02', 'Công ty Bình Minh');
