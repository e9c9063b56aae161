''' <summary>
''' 001_ADMIN's jobs, one test each, on the example's sample rows (entity ENT1).
''' </summary>
Public Class AdminJobsTests

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test reloads the sample rows and starts
    ''' from the same data whatever order the tests run in.
    ''' </summary>
    Public Sub New()
        LoadSample()
    End Sub

    <Fact>
    Public Sub A01_ListsTheEntitysRatesAndReferenceCurrency()
        ' The paging test shows the second argument is the page size and the third the page, so
        ' this asks for page 1 of up to 10 rows; the pattern needs GBP before USD, each with its
        ' stored rate.
        Dim r As String = Create("ADMIN.ImplCURRENCY").ImpList("", "10", "1")
        Assert.Matches("<lstcur><row><dev>GBP</dev><cours>0.86</cours>.*<row><dev>USD</dev><cours>1.08</cours>", r)
        Assert.Contains("<devref>EUR</devref>", r)
    End Sub

    <Fact>
    Public Sub A02_SavesNewCurrenciesAtRateOneAndTheReferenceCurrency()
        ' USD already exists at 1.08 and keeps that rate, CHF is new and gets 1, and the reference
        ' table ends with only the reference currency passed as the second argument.
        Create("ADMIN.ImplCURRENCY").ImplSave("USD;CHF", "CHF", "")
        Assert.Equal(1D, CDec(Scalar("SELECT COURS FROM COURS_DEVISE_WEB WHERE VPNAME='ENT1' AND DEVISE='CHF'")))
        Assert.Equal(1.08D, CDec(Scalar("SELECT COURS FROM COURS_DEVISE_WEB WHERE VPNAME='ENT1' AND DEVISE='USD'")))
        Assert.Equal({"CHF"}, Values("SELECT DEVISE FROM DEVISE_REF_WEB WHERE VPNAME='ENT1'"))
    End Sub

    <Fact>
    Public Sub A03_ChangesOneRateAndRefusesAnInvalidRate()
        Dim o As Object = Create("ADMIN.ImplCURRENCY")
        o.ImplMdfRate("USD", "1.2345", "")
        Assert.Equal(1.2345D, CDec(Scalar("SELECT COURS FROM COURS_DEVISE_WEB WHERE VPNAME='ENT1' AND DEVISE='USD'")))
        ' The refused text must leave the stored rate alone, which the next line checks by reading
        ' the 1.2345 written just before.
        Assert.StartsWith("[50002]", Fails(Sub() o.ImplMdfRate("USD", "1,2x", "")))
        Assert.Equal(1.2345D, CDec(Scalar("SELECT COURS FROM COURS_DEVISE_WEB WHERE VPNAME='ENT1' AND DEVISE='USD'")))
    End Sub

    <Fact>
    Public Sub A04_DeletesTheCheckedCurrenciesOrAllButTheUnchecked()
        Dim o As Object = Create("ADMIN.ImplCURRENCY")
        ' The first argument carries the checked currencies; deleting GBP leaves the sample's
        ' other currency, USD.
        o.ImplDelDev("µDEV=GBP", "", "", "", "")
        Assert.Equal({"USD"}, Values("SELECT DEVISE FROM COURS_DEVISE_WEB WHERE VPNAME='ENT1'"))
        o.ImplSave("CHF;JPY", "", "")
        ' With "ALL" the second argument lists the currencies left unchecked, so after adding CHF
        ' and JPY only JPY survives; the fourth argument is built with the object's own
        ' TxtToBase64.
        o.ImplDelDev("", "µDEV=JPY", "ALL", o.TxtToBase64("selection"), "")
        Assert.Equal({"JPY"}, Values("SELECT DEVISE FROM COURS_DEVISE_WEB WHERE VPNAME='ENT1'"))
    End Sub

    <Fact>
    Public Sub A05_ReadsTheProfilesAndTheDashboardAccessOfOne()
        Dim r As String = Create("ADMIN.ImplDASHBOARD").ImplListAccess("1")
        Assert.Contains("<profil><row><IDPRF>1</IDPRF><PROFIL><![CDATA[Administrators]]></PROFIL></row></profil>", r)
        Assert.Contains("<access idprf=""1""><row><IDDASHBOARD>10</IDDASHBOARD><ISDEFAULT>1</ISDEFAULT></row><row><IDDASHBOARD>11</IDDASHBOARD><ISDEFAULT>0</ISDEFAULT></row></access>", r)
    End Sub

    <Fact>
    Public Sub A06_SetsTheDashboardsOfAProfileAndItsDefault()
        ' Profile 1 starts with dashboards 10 (default) and 11, as A05 reads; after the call it
        ' has exactly 12 and 13, and only 13 is the default.
        Create("ADMIN.ImplDASHBOARD").ImplSetAccess("1", "13", "µID=12µID=13", "", "", "")
        Assert.Equal({"12", "13"}, Values("SELECT IDDASHBOARD FROM DASHBOARDACCESS WHERE VPNAME='ENT1' AND IDPRF=1 ORDER BY IDDASHBOARD"))
        Assert.Equal({"13"}, Values("SELECT IDDASHBOARD FROM DASHBOARDACCESS WHERE VPNAME='ENT1' AND IDPRF=1 AND ISDEFAULT=1"))
    End Sub

    <Fact>
    Public Sub A07_ReadsTheListViewOptions()
        ' The whole string is compared, so any change of attribute order, element name or boolean
        ' text breaks this test.
        Assert.Equal("<optview><row svc=""PAYEFR"" lst=""1""><dtread>True</dtread><osearch>False</osearch></row></optview>",
                     Create("ADMIN.ImplOPTVIEWLIST").ImplViewOptViewLst())
    End Sub

    <Fact>
    Public Sub A08_SavesTheListViewOptionsFromTheRequest()
        ' The form fields are named service, list and option joined by underscores, with "on"
        ' meaning set; only these two pairs end up flagged, so the sample's flagged PAYEFR list 1
        ' is cleared by the save.
        Create("ADMIN.ImplOPTVIEWLIST").ImplSaveOptViewLst(Request("ADMIN", "PAYEFR_2_DREAD", "on", "MANDATFR_3_OSEARCH", "on"))
        Assert.Equal({"MANDATFR3", "PAYEFR2"}, Values("SELECT {fn concat(SERVICE,LIST)} FROM OPTVIEWLIST WHERE VPNAME='ENT1' AND (DIRTYREAD=1 OR ONLYSEARCH=1) ORDER BY SERVICE"))
        ' Seven rows remain although only two are flagged, so options that are off stay stored as
        ' rows with both flags at 0.
        Assert.Equal(7, CInt(Scalar("SELECT COUNT(*) FROM OPTVIEWLIST WHERE VPNAME='ENT1'")))
    End Sub

End Class
