-- The ARCHIVE table of archive.mdb, which UploadDB.aspx writes and reads (Access / Jet SQL).
CREATE TABLE ARCHIVE (
    ID COUNTER PRIMARY KEY,
    filename TEXT(255),
    BLOB LONGBINARY
);
