''' <summary>
''' 008_WEBMONITOR's jobs, one test each, on the example's sample rows: USER1 of ENT1 supervises
''' contracts 1 (SVCIN), 2 (SVCOUT) and 3 (EBICS-T); transfer 1 received, 2 sent file 100 (archive 900).
''' </summary>
Public Class MonitorJobsTests

    Public Sub New()
        LoadSample()
    End Sub

    <Fact>
    Public Sub W01_ListsTheTransferSessionsOfOneDirection()
        Dim o As Object = Create("WEBMONITOR.ImplWMHST")
        ' The first argument picks the direction: "1" gives the row with transfer 1 on SVCIN, "0"
        ' below gives transfer 2, sorted on column 3000 ascending; each list ends with an empty
        ' admin element.
        Assert.Matches("<lsthst><row>.*<col i=""3005""><!\[CDATA\[SVCIN\]\]></col>.*<col i=""3000""><!\[CDATA\[1\]\]></col>.*</row><admin/></lsthst>", o.ImplLstSession("1", "", "1", "10", ""))
        Assert.Contains("<col i=""3000""><![CDATA[2]]></col>", o.ImplLstSession("0", "3000", "1", "10", "asc"))
        Assert.DoesNotContain("<relance/>", o.ImplLstSession("1", "", "1", "10", ""))
    End Sub

    <Fact>
    Public Sub W02_ListsTheMonitoredFilesInTheDefaultOrAStoredDisplayModel()
        Dim o As Object = Create("WEBMONITOR.ImplWMHST")
        ' The last argument 0 takes the default display model, which has column 2001 holding file
        ' 100.
        Assert.Contains("<col i=""2001""><![CDATA[100]]></col>", o.ImplLstFile("", "1", "10", "0", "0", "", "", 0, 0))
        ' With the stored model (last argument 1) the header echoes the sort column and order and
        ' lists the model's columns as 2011, 2014, 2012; column 2011 then holds PAY-1, the text
        ' LoadSample wrote to file 100's temporary file.
        Dim r As String = o.ImplLstFile("", "1", "10", "0", "0", "2011", "asc", 0, 1)
        Assert.StartsWith("<lstfield filedid=""2011"" orderby=""asc""><item i=""2011""/><item i=""2014""/><item i=""2012""/></lstfield>", r)
        Assert.Contains("<row><col i=""100ANOCOM""><![CDATA[0]]></col><col i=""2011""><![CDATA[PAY-1]]></col><col i=""2014"">", r)
    End Sub

    <Fact>
    Public Sub W03_ConvertsADateToItsJulianDay()
        Dim o As Object = Create("WEBMONITOR.ImplWMHST")
        ' 2440588 is the Julian day number of 1 January 1970; 2000-03-03 is 10957 + 62 = 11019
        ' days later, giving 2451607. Day and month are both 3, so this does not fix their order.
        Assert.Equal(2440588 + (New Date(2000, 3, 3) - New Date(1970, 1, 1)).Days, CInt(o.ImplConvertDateToJulian("03/03/2000")))
        ' An ISO-formatted date is refused with the [26018] message.
        Assert.StartsWith("[26018]", Fails(Sub() o.ImplConvertDateToJulian("2000-03-03")))
    End Sub

    <Fact>
    Public Sub W04_RetriesAReceptionAndRecordsTheNewJob()
        ' The checked-list argument selects transfer 1; the retry writes a COMRELANCE row whose
        ' CHILDNUMREQINT is the new job, and that job's history row has ACCES 1.
        Assert.Equal(0, CInt(Create("WEBMONITOR.ImplWMHST").ImplRetryRecv("µHSTID=1")))
        ' If no retry row was written, Scalar gives Nothing and the test fails here.
        Dim l_strJob As String = Scalar("SELECT CHILDNUMREQINT FROM COMRELANCE WHERE HSTID=1").ToString()
        Assert.Equal({"1"}, Values("SELECT ACCES FROM HST_TRF WHERE NUMREQINT=?", l_strJob))
    End Sub

    <Fact>
    Public Sub W05_RetriesASendAndRecordsTheNewJob()
        Assert.Equal(0, CInt(Create("WEBMONITOR.ImplWMHST").ImplRetrySend("µHSTID=2")))
        Dim l_strJob As String = Scalar("SELECT CHILDNUMREQINT FROM COMRELANCE WHERE HSTID=2").ToString()
        ' The new send job is found through SRVCOM_JOB.REQUESTID, whose history row must be the
        ' one for file 100 with NUMREQINT REQ2.
        Assert.Equal({"REQ2"}, Values("SELECT H.NUMREQINT FROM HST_TRF H, SRVCOM_JOB J WHERE H.HSTID=J.HSTID AND J.REQUESTID=? AND H.IDFICVFS=100", l_strJob))
    End Sub

    <Fact>
    Public Sub W06_GivesTheSignersOfAFile()
        Assert.Equal("<sign1>USER1</sign1><sign2>USER2</sign2>", Create("WEBMONITOR.ImplWMHST").ImplHstMobileStatus("500", "-1"))
    End Sub

    <Fact>
    Public Sub W07_GivesTheSignatureHistoryAndEventsOfAFile()
        ' The pattern is anchored at both ends, so the output holds only this hstlist: statuses
        ' 11018 then 11020, then events of type 2 mentioning the signed file.
        Dim r As String = Create("WEBMONITOR.ImplWMHST").ImplHstSign("500")
        Assert.Matches("^<hstlist i=""500""><status><row><STATUS>11018</STATUS>.*<STATUS>11020</STATUS>.*</status><evt><row><TYPE_EVT>2</TYPE_EVT>.*File 500 signed.*</evt></hstlist>$", r)
    End Sub

    <Fact>
    Public Sub W08_SearchesTheTransferHistoryWithTheSignatureInformation()
        ' The first argument is an SQL fragment added to the filter; without it USER1 sees two
        ' transfers (see RulesTests), with ACCES = 0 only one.
        Dim r As String = Create("WEBMONITOR.ImplWMHST").ImplHstTransfert(" AND HST_TRF.ACCES = 0", "1", "10", "", "", 0)
        Assert.Contains("<numelmt>1</numelmt>", r)
        Assert.Contains("<app><![CDATA[PAYFR]]></app><archnum>42</archnum><nbsign>2</nbsign><name1><![CDATA[SIGNER1]]></name1>", r)
        ' These are the sent and received counters with their rejected and refused counts, read
        ' from the sample rows.
        Assert.Contains("<nbrem>3</nbrem><nbrec>10</nbrec><nbremrej>1</nbremrej><nbrecrej>0</nbrecrej><nbremref>0</nbremref><nbrecref>2</nbrecref>", r)
    End Sub

    <Fact>
    Public Sub W09_GivesTheTransferHistoryOfAFileWithItsExitEvents()
        Dim r As String = Create("WEBMONITOR.ImplWMHST").ImplHstCom("100")
        Assert.Matches("^<hstlist i=""100""><row>.*<HSTID>2</HSTID>.*<exit><row>.*exit done.*</exit><infosign><row>", r)
    End Sub

    <Fact>
    Public Sub W10_ListsThePaymentBatchesOfAFile()
        Assert.Contains("<lsthstrm><row><idbatch>1</idbatch><idremise>30</idremise><vir_type>1</vir_type><status>3001</status>",
                        Create("WEBMONITOR.ImplWMHST").ImplPayLstHstRm("700", "", "1", "10"))
    End Sub

    <Fact>
    Public Sub W11_GivesTheStatusHistoryOfABatch()
        ' Both items belong to batch 30; the 3001 item with its text comes before the status 1
        ' item.
        Assert.Matches("^<srm><item i=""30"">.*<s>3001</s>.*<sc><!\[CDATA\[SWIFT ACK received\]\]></sc></item><item i=""30"">.*<s>1</s>.*</srm>$",
                       Create("WEBMONITOR.ImplWMHST").ImplPayHstRmStatusList("700", "30"))
    End Sub

    <Fact>
    Public Sub W12_CountsTheFilesTheUserSignedToday()
        ' The character class accepts either decimal separator, since the amount is formatted by
        ' the current culture. DateFilters shows one file with two signature statuses today giving
        ' "2;20", so the count is per signature status and each adds its file's amount.
        Assert.Matches("^1;1250[.,]5$", Create("WEBMONITOR.ImplWMHST").ImplHstSignByUsr("-1"))
    End Sub

    <Fact>
    Public Sub W13_ListsTheContractsAUserMaySupervise()
        ' a="1" marks contracts USER1 already supervises (2), a="0" listable ones not granted (5),
        ' and contract 4 is not offered at all.
        Dim r As String = Create("WEBMONITOR.ImplWMSECURITY").ImplLstContractAccess("", "USER1", "1", "10")
        Assert.Contains("<row a=""1""><id>2</id><vpname><![CDATA[ENT1]]></vpname><vxname><![CDATA[SVCOUT]]></vxname><vcname><![CDATA[]]></vcname><lib><![CDATA[Payments out]]></lib>", r)
        Assert.Contains("<row a=""0""><id>5</id>", r)
        Assert.DoesNotContain("<id>4</id>", r)
        ' Contract 5, unchecked on a visited page, stays checked when only contract 15 was removed.
        Assert.Contains("<row a=""1""><id>5</id>", Create("WEBMONITOR.ImplWMSECURITY").ImplLstContractAccess("", "USER1", "1", "10", "", "µID=15", "", "(1)"))
    End Sub

    <Fact>
    Public Sub W14_GrantsAndRevokesSupervisionRights()
        Dim o As Object = Create("WEBMONITOR.ImplWMSECURITY")
        ' "ALL" grants every listable contract, the same 1, 2, 3 and 5 as W13's list without 4;
        ' "NONE" then removes them all.
        o.ImplSetContractAccess("USER2", Request("WEBMONITOR", "ADDACT", "ALL"))
        Assert.Equal({"1", "2", "3", "5"}, Values("SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME='USER2' ORDER BY WMREID"))
        o.ImplSetContractAccess("USER2", Request("WEBMONITOR", "ADDACT", "NONE"))
        Assert.Empty(Values("SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME='USER2'"))
    End Sub

    <Fact>
    Public Sub W15_ListsTheEbicsTContracts()
        Assert.Matches("<ebicstlist><row><LIBELLE><!\[CDATA\[Bank one EBICS-T\]\]></LIBELLE><VPNAME>ENT1</VPNAME>.*<HOSTID><!\[CDATA\[HOST1\]\]></HOSTID>",
                       Create("WEBMONITOR.ImplWMSECURITY").ImplLstContractEbicsT("1", "10", "", "", ""))
        ' The second call sorts on column 5004 ascending and must still return HOST1's row.
        Assert.Contains("<HOSTID><![CDATA[HOST1]]></HOSTID>", Create("WEBMONITOR.ImplWMSECURITY").ImplLstContractEbicsT("1", "10", "", "5004", "asc"))
    End Sub

    <Fact>
    Public Sub W16_WritesTheEbicsInitialisationLetter()
        Dim o As Object = Create("WEBMONITOR.ImplWMSECURITY")
        Dim l_strFile As String = IO.Path.GetTempFileName()
        ' Certificates are generated for ENT1 and BANK1 before the letter is written to the
        ' temporary file.
        o.ImplGenNewCert("ENT1", "BANK1")
        o.ImplGenEbicsInitLetter("ENT1", "BANK1", l_strFile)
        ' The file is read as text, so the identifier line must appear uncompressed in the PDF
        ' bytes for the check to find it.
        Dim l_strPdf As String = IO.File.ReadAllText(l_strFile)
        Assert.StartsWith("%PDF", l_strPdf)
        Assert.Contains("Host HOST1, partner PART1, user USR1", l_strPdf)
    End Sub

    <Fact>
    Public Sub W17_ListsPickListValues()
        Dim o As Object = Create("WEBMONITOR.ImplWMSECURITY")
        ' The pick-list type and the opener form name are echoed back before the items; SVCFUNC
        ' items are labelled with their code in brackets.
        Assert.Contains("<type>SVCFUNC</type><openerformname>f1</openerformname><item id=""PAYOUT""><label><![CDATA[Payments out (PAYOUT)]]></label></item></select>",
                        o.ImplLstSelectMenu("1", "10", "SVCFUNC", "f1"))
        Assert.Contains("<item id=""ENT1""><label><![CDATA[ENT1]]></label></item></select>", o.ImplLstSelectMenu("1", "10", "PART", "f1"))
    End Sub

    <Fact>
    Public Sub W18_InitialisesTheEbicsContract()
        Dim o As Object = Create("WEBMONITOR.ImplWMSECURITY")
        o.ImplGenNewCert("ENT1", "BANK1")
        ' After generating, initialisation sets the user to state 3 and fills INITDATE.
        o.ImplInitCert("ENT1", "BANK1")
        Assert.Equal({"3"}, Values("SELECT STATE FROM EBICSUSERS_DEM WHERE VPNAME='ENT1' AND INITDATE IS NOT NULL"))
    End Sub

    <Fact>
    Public Sub W19_ResetsTheCertificates()
        Dim o As Object = Create("WEBMONITOR.ImplWMSECURITY")
        ' The user is forced into the initialised state first, so the reset has something to undo:
        ' state 4 and an empty INITDATE.
        Exec("UPDATE EBICSUSERS_DEM SET STATE=3, INITDATE=NOW() WHERE VPNAME='ENT1'")
        o.ImplResetCert("ENT1", "BANK1")
        Assert.Equal({"4"}, Values("SELECT STATE FROM EBICSUSERS_DEM WHERE VPNAME='ENT1' AND INITDATE IS NULL"))
    End Sub

    <Fact>
    Public Sub W20_GeneratesNewCertificates()
        Create("WEBMONITOR.ImplWMSECURITY").ImplGenNewCert("ENT1", "BANK1")
        Dim l_strSig As String = Scalar("SELECT SIG_CERTIFICATE FROM EBICSUSERS_DEM WHERE VPNAME='ENT1'").ToString()
        Assert.StartsWith("SIG_USR1.BANK1-", l_strSig)
        ' LIKE with a trailing % matches whatever hash follows; exactly one vault link must point
        ' at the new signature certificate.
        Assert.Equal({"1"}, Values("SELECT COUNT(*) FROM KEYVAULT WHERE LINK LIKE ?", "PFX:" & l_strSig & ";hash=%"))
    End Sub

    <Fact>
    Public Sub W21_ListsTheContractsOfTheAffiliatedEntities()
        ' Contract 5 belongs to BANKA with ENT2 as the third name, is listed unchecked for USER2,
        ' and is the only id in reflist.
        Dim r As String = Create("WEBMONITOR.ImplWMSECURITY").ImplLstContractAccessAFrd("USER2", "1", "10")
        Assert.Contains("<cont><row a=""0""><id>5</id><vpname><![CDATA[BANKA]]></vpname><vxname><![CDATA[SVCOUT]]></vxname><vcname><![CDATA[ENT2]]></vcname>", r)
        Assert.Contains("<reflist>5</reflist>", r)
    End Sub

    <Fact>
    Public Sub W22_SetsTheAffiliatedEntitiesRights()
        Dim o As Object = Create("WEBMONITOR.ImplWMSECURITY")
        ' Same "ALL" and "NONE" as W14, but on the affiliated-entity rights table, where only
        ' contract 5 is granted.
        o.ImplSetContractAccessAFrd("USER2", Request("WEBMONITOR", "ADDACT", "ALL"))
        Assert.Equal({"5"}, Values("SELECT WMREID FROM AFRIGHTUSER WHERE VUNAME='USER2'"))
        o.ImplSetContractAccessAFrd("USER2", Request("WEBMONITOR", "ADDACT", "NONE"))
        Assert.Empty(Values("SELECT WMREID FROM AFRIGHTUSER WHERE VUNAME='USER2'"))
    End Sub

End Class
