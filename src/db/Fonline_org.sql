-- Fonline_org.mdb のひな形（起動時に作業フォルダへ Fonline.mdb としてコピーする）。
-- プログラムが作らずに読むテーブル dav010（ファイル管理）を持つ。dav013 は起動時に作る。
-- 列は OdbcRecordStore の Access 用 CREATE TABLE と同じ。
CREATE TABLE dav010 (
    s_name        text(50)      Not Null,
    p_code        text(20)      Not Null,
    work_no       long              Null,
    fullfname     text(255)     Not Null,
    webfname      memo              Null,
    fupdate       text(15)          Null,
    fsize         currency          Null,
    websize       currency          Null,
    basefolder    text(255)         Null,
    orgfname      text(255)         Null,
    wkfg          long              Null,
    lot           text(15)          Null,
    cname         text(50)          Null,
    history       memo              Null,
    err_msg       text(255)         Null,
    refupdate     text(20)          Null,
    refwebdate    text(20)          Null,
    dav010_yo01   text(50)          Null,
    dav010_yo02   text(100)         Null,
    dav010_yo03   text(100)         Null,
    dav010_yo04   text(255)         Null,
    dav010_yo05   text(255)         Null,
    dav010_yo06   memo              Null,
    dav010_yo07   memo              Null,
    lockfg        text(30)          Null,
    enabled       text(1)           Null,
    lastupdate    long              Null,
CONSTRAINT  dav010Pindex PRIMARY KEY (s_name,p_code,fullfname)
);
