-- BakupLog_org.mdb のひな形（起動時に作業フォルダへ BakupLog.mdb としてコピーする）。
-- プログラムが作らずに読むテーブル dav011（送信予約）と dav012（送受信ログ）を持つ。
-- 列は OdbcRecordGateway・OdbcTableAccess の Access 用 CREATE TABLE と同じ。
-- ただし dav012 の time_required, fsize, sendsize は double とする。ログ表示の SQL がこれらを
-- 割り算し（Access の / は小数の割り算）、SQLite は整数どうしの割り算を整数で返すため。
CREATE TABLE dav011 (
    s_name         text(50)      Not Null,
    p_code         text(20)      Not Null,
    QinTime        text(15)      Not Null,
    fullfname      text(255)     Not Null,
    tmpfname       text(255)         Null,
    WkFg           long              Null,
    FileFolderFG   long              Null,
    StartTime      text(15)          Null,
    dav011_yo01    text(100)         Null,
    dav011_yo02    text(100)         Null,
    dav011_yo03    text(255)         Null,
    dav011_yo04    text(255)         Null,
    dav011_yo05    text(255)         Null,
CONSTRAINT  dav011Pindex PRIMARY KEY (s_name,p_code,QinTime,fullfname)
);
CREATE TABLE dav012 (
    s_name          text(50)      Not Null,
    p_code          text(20)      Not Null,
    fullfname       text(255)     Not Null,
    send_date       text(15)      Not Null,
    wkdevstr        text(5)           Null,
    results         text(5)           Null,
    wkdev           long              Null,
    status          long              Null,
    time_required   double            Null,
    filename        text(255)         Null,
    fupdate         text(15)          Null,
    fsize           double            Null,
    sendsize        double            Null,
    lot             text(15)          Null,
    call_program    text(40)          Null,
    cname           text(50)          Null,
    err_msg         memo              Null,
    refupdate       text(20)          Null,
    refwebdate      text(20)          Null,
    dav012_yo01     text(50)          Null,
    dav012_yo02     text(100)         Null,
    dav012_yo03     text(100)         Null,
    dav012_yo04     text(255)         Null,
    dav012_yo05     text(255)         Null,
    dav012_yo06     memo              Null,
    dav012_yo07     memo              Null,
CONSTRAINT  dav012Pindex PRIMARY KEY (s_name,p_code,fullfname,send_date)
);
