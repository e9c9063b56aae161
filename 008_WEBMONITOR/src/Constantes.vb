''' <summary>
''' The database kinds Dsn_FiType tells apart (011's DsnType: SqlServer = 1, Oracle = 2), under the two
''' names the files use.
''' </summary>
Public Module Constantes

    Public Enum DbMsType As Short
        ORACLE = 2
    End Enum

    Public Enum DatabaseType As Short
        WM_ORACLE = 2
    End Enum

End Module
