-- The system database (getcon.GetSyscon: <database>\Database\Data\shivi2012.s3db).
CREATE TABLE sysvar (Name TEXT PRIMARY KEY, Val TEXT, Type TEXT);
INSERT INTO sysvar (Name, Val, Type) VALUES
 ('version', 'nordanix', 'C'),
 ('Language', 'V', 'C'),
 ('MsgText', 'Đồng ý,Có,Không,,,,,,,,,,Danh mục', 'C'),
 ('ImageDir', 'Images/', 'C'),
 ('cldFont', 'Tahoma', 'C'),
 ('CurrUserID', '1', 'C'),
 ('m_not_blank', 'Không được để trống!', 'C'),
 ('m_dup_field', 'Mã đã có!', 'C'),
 ('m_dup_recid', 'Số chứng từ đã có!', 'C'),
 ('m_sure_del', 'Có chắc xóa không?', 'C'),
 ('Server1', '127.0.0.1,1433', 'C'),
 ('User1', 'sa', 'C'),
 ('Password1', 'sa', 'C'),
 ('Database1', 'sqlserver', 'C'),
 ('Host', '127.0.0.1', 'C'),
 ('Port', '1521', 'C'),
 ('Service', 'oracle.s3db', 'C'),
 ('User', 'system', 'C'),
 ('Password', 'system', 'C');
-- The number patterns hold no comma: Export splits Formats, where they are put, on commas.
CREATE TABLE options (Name TEXT PRIMARY KEY, Val TEXT, Type TEXT);
INSERT INTO options (Name, Val, Type) VALUES
 ('m_ip_gia', '#########0.00', 'C'),
 ('m_ip_tien', '###########0', 'C'),
 ('m_ip_sl', '########0.000', 'C'),
 ('m_WrkStation', '01', 'C');
CREATE TABLE tblLookup (Code TEXT PRIMARY KEY, nfielddf INTEGER, noprdf INTEGER, cField TEXT, cTable TEXT,
 cOrder TEXT, cKey TEXT, Fields TEXT, Headers TEXT, Formats TEXT, Widths TEXT, Title TEXT);
INSERT INTO tblLookup VALUES
 ('DMKH', 1, 0, 'ma_kh', 'dmkh', 'ma_kh', '1=1', 'ma_kh,ten_kh', 'Mã,Tên', '@,@', '80,200', 'Danh mục khách hàng');
CREATE TABLE Reports (form TEXT, rep_id TEXT, Fields TEXT, Headers TEXT, Title TEXT, Fields2 TEXT, Headers2 TEXT,
 Title2 TEXT, Formats TEXT, Widths TEXT, PRIMARY KEY (form, rep_id));
CREATE TABLE dir (code TEXT PRIMARY KEY, Fields TEXT, Headers TEXT, Title TEXT, Fields2 TEXT, Headers2 TEXT,
 Title2 TEXT, Formats TEXT, Widths TEXT);
INSERT INTO dir VALUES
 ('DMKH', 'ma_kh,ten_kh', 'Mã,Tên', 'Danh mục khách hàng', 'ma_kh,ten_kh', 'Code,Name', 'Customers', '@,@', '10,30');
