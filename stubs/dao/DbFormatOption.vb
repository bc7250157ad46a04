' Stand-in for DAO's database format constants (DatabaseTypeEnum of the DAO library that comes with
' Access/Jet), used by AccessDbCompactor. Here the databases are SQLite files: the format is
' accepted and the file is written in SQLite's own format.
Public Enum DbFormatOption
    dbVersion40 = 64
    dbVersion120 = 128
End Enum
