Imports System.IO

''' <summary>
''' What the tests share: rows put in the project's MariaDB (test.sh starts it; DB_PORT says where)
''' through the ADODB stand-in, and MANDATE.MANDATE set up as a host sets it, one entity a test.
''' </summary>
Module Db

    Public Const DSN As String = "Provider=SQLOLEDB;Data Source=127.0.0.1,3307;Initial Catalog=backend;User ID=backend;Password=backend"

    Private ReadOnly s_astrTables() As String = {"MDTMASTER", "MDTMASTERHST", "MDTBENEF", "ICS", "MDTECYCLEVIE", "MDTEOPTIMP", "MDTEMODEIMP",
        "MDTECOMPRUM", "MDTOPTPDF", "MDTESIGNELECT", "MDTEUTIL", "MANDAT", "BENEF", "LSTURLBASE", "ENTITE", "SIGN_ENT", "UTILS", "VIR", "GESTION_REGLE"}

    Sub Exec(ParamArray p_aSql() As String)
        Dim l_oConn As New ADODB.Connection
        l_oConn.Open(DSN)
        For Each l_strSql As String In p_aSql
            l_oConn.Execute(l_strSql)
        Next
        l_oConn.Close()
    End Sub

    Function Scalar(ByVal p_strSql As String) As Object
        Dim l_oConn As New ADODB.Connection
        l_oConn.Open(DSN)
        Dim l_oRs As ADODB.Recordset = l_oConn.Execute(p_strSql)
        Scalar = If(l_oRs.EOF, Nothing, l_oRs.Fields(0).Value)
        l_oConn.Close()
    End Function

    ' The install folder of the example (MANDAT.RPT), found above the test's folder.
    Function InstallPath() As String
        Dim l_oDir As New DirectoryInfo(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location))
        While Not Directory.Exists(Path.Combine(l_oDir.FullName, "005_MANDATE", "install"))
            l_oDir = l_oDir.Parent
        End While
        Return Path.Combine(l_oDir.FullName, "005_MANDATE", "install") & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' A fresh entity p_strVp with its user (p_strVp & "U", may create and modify debtors), its
    ''' address, and two debtors D1 (FR) and D2 (DE); returns MANDATE.MANDATE on it.
    ''' </summary>
    Function NewMandate(ByVal p_strVp As String) As Object
        For Each l_strTable As String In s_astrTables
            Exec("DELETE FROM " & l_strTable & " WHERE VPNAME = '" & p_strVp & "'")
        Next
        Exec("DELETE FROM MDTEMODCREABENEF WHERE VUNAME LIKE '" & p_strVp & "%'",
             "INSERT INTO ENTITE (VPNAME, NOM, TYPE_PARTENAIRE) VALUES ('" & p_strVp & "', 'Entity " & p_strVp & "', 2)",
             "INSERT INTO SIGN_ENT (VPNAME, ADRESSE1, CODE_POSTAL, VILLE, CODEPAYS) VALUES ('" & p_strVp & "', '1 rue de la Paix', '75002', 'Paris', 'FR')",
             "INSERT INTO UTILS (VUNAME, VPNAME, NOM_UTIL, PRENOM_UTIL) VALUES ('" & p_strVp & "U', '" & p_strVp & "', 'Tester', 'Ann')",
             "INSERT INTO MDTEMODCREABENEF (VUNAME, CREA, MDTEMODCREABENEF.MOD) VALUES ('" & p_strVp & "U', 1, 1)",
             "INSERT INTO BENEF (VPNAME, BENEF_NAME, BENEF_LABEL, BENEF_TOWN, BENEF_COUNTRY, BENEF_BANK_NAME, BENEF_BANK_COUNTRY, BENEF_BIC_CODE, BENEF_RIB_TYPE, BENEF_RIB, TYPE) VALUES " &
             "('" & p_strVp & "', 'D1', 'Debtor One', 'Lyon', 'FR', 'Bank One', 'FR', 'AGRIFRPP', 1, '30006000011234567890189', 2), " &
             "('" & p_strVp & "', 'D2', 'Debtor Two', 'Berlin', 'DE', 'Bank Two', 'DE', 'COBADEFF', 1, '370400440532013000', 2)")

        Dim l_oMandate As Object = New MANDATE.MANDATE()
        l_oMandate.EntityName = p_strVp
        l_oMandate.FullEntityName = "Entity " & p_strVp
        l_oMandate.UserName = p_strVp & "U"
        l_oMandate.FullUserName = "Ann Tester"
        l_oMandate.DsnFi = DSN
        l_oMandate.DsnFiType = 1
        l_oMandate.DbTO = 30
        l_oMandate.ValidatingPrivilege = True
        l_oMandate.InstallPath = InstallPath()
        Return l_oMandate
    End Function

    ' KEY=value pairs as the host's request.
    Function Request(ParamArray p_aPairs() As String) As MANDATE.REQUESTDATA
        Dim l_oRequest As New MANDATE.REQUESTDATA()
        For Each l_strPair As String In p_aPairs
            l_oRequest(l_strPair.Substring(0, l_strPair.IndexOf("="c))) = l_strPair.Substring(l_strPair.IndexOf("="c) + 1)
        Next
        Return l_oRequest
    End Function

    ' A creditor identifier FR72ZZZ123456 of the entity; returns its id.
    Function NewIcs(ByVal p_oMandate As Object) As Integer
        p_oMandate.ICS().Create(Request("CREAN=" & p_oMandate.EntityName, "COUNTRY=FR", "KEY=72", "CODE=ZZZ", "ID=123456", "USEDEFAULT=1"))
        Return CInt(Scalar("SELECT MAX(IDICS) FROM ICS WHERE VPNAME = '" & p_oMandate.EntityName & "'"))
    End Function

    ' A mandate of debtor p_strPayeur with an automatic RUM (plus any extra KEY=value); returns its id.
    Function NewMdt(ByVal p_oMandate As Object, ByVal p_iIcs As Integer, ByVal p_strPayeur As String, ParamArray p_aExtra() As String) As Integer
        Dim l_oRequest As MANDATE.REQUESTDATA = Request("CALRUM=OK", "SCHEMA=0", "ICS=" & p_iIcs, "CREAN=" & p_oMandate.EntityName, "PAYEUR=" & p_strPayeur,
            "TYPERECUR=1", "DATEMIGROPT=0", "DATESIGN=12/01/2026", "DATESIGNWHERE=Paris", "INFOCPLTLANG=1036")
        For Each l_strPair As String In p_aExtra
            l_oRequest(l_strPair.Substring(0, l_strPair.IndexOf("="c))) = l_strPair.Substring(l_strPair.IndexOf("="c) + 1)
        Next
        p_oMandate.MDT().Create(l_oRequest)
        Return CInt(Scalar("SELECT MAX(IDMANDAT) FROM MDTMASTER WHERE VPNAME = '" & p_oMandate.EntityName & "'"))
    End Function

End Module
