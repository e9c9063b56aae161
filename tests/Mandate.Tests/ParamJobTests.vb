''' <summary>One test a settings set of PARAM (MANDATE.PARAMETERS), as the host calls them.</summary>
Public Class ParamJobTests

    ''' <summary>
    ''' Builds a life-cycle request with all five ACTIV_* fields set. ICS is added only when it is
    ''' positive, so AnyCycle(0) gives a cycle with no ICS. Extra pairs are split at their first '='
    ''' and overwrite earlier keys.
    ''' </summary>
    Private Shared Function AnyCycle(ByVal p_iIcs As Integer, ParamArray p_aMore() As String) As MANDATE.REQUESTDATA
        Dim l_oRequest As MANDATE.REQUESTDATA = Request("ACTIV_ZONE=1", "ACTIV_SCHEMA=2", "ACTIV_SRC=2", "ACTIV_MODE=2", "ACTIV_TYPE=2")
        If p_iIcs > 0 Then l_oRequest("ICS") = p_iIcs.ToString()
        For Each l_strPair As String In p_aMore
            l_oRequest(l_strPair.Substring(0, l_strPair.IndexOf("="c))) = l_strPair.Substring(l_strPair.IndexOf("="c) + 1)
        Next
        Return l_oRequest
    End Function

    ''' <summary>
    ''' Creates one cycle without an ICS and one for ics, so the list counts 2. The ics row shows
    ''' its label with the sign zone still off, and ModCycle then turns SIGN_ZONE on. Deleting by
    ''' ics leaves only the cycle without an ICS.
    ''' </summary>
    <Fact>
    Public Sub ManagesLifeCycles()
        Dim m As Object = NewMandate("PCYC")
        Dim ics As Integer = NewIcs(m)
        m.PARAMETERS().CreaCycle(AnyCycle(0))
        m.PARAMETERS().CreaCycle(AnyCycle(ics))
        Dim xml As String = m.PARAMETERS().ListCycle("1", "20")
        Assert.Contains("<numelmt>2</numelmt>", xml)
        Assert.Contains("<id>" & ics & "</id><lab>FR72ZZZ123456</lab><activzone>1</activzone><signzone>0</signzone>", xml)
        m.PARAMETERS().ModCycle(AnyCycle(ics, "SIGN_ZONE=1", "SIGN_SCHEMA=2", "SIGN_SRC=2", "SIGN_MODE=2", "SIGN_TYPE=2"))
        Assert.Contains("<SIGN_ZONE>1</SIGN_ZONE>", m.PARAMETERS().ViewCycle("MOD", ics.ToString(), Request()))
        m.PARAMETERS().DelCycle(Request("NB_REF=µREF_" & ics & "=" & ics, "NB_REF_ALL=AUCUN", "NB_REF_RMV=NONE"))
        Assert.Contains("<numelmt>1</numelmt>", m.PARAMETERS().ListCycle("1", "20"))
    End Sub

    <Fact>
    Public Sub ManagesImportOptions()
        Dim m As Object = NewMandate("POPT")
        Dim ics As Integer = NewIcs(m)
        Dim options() As String = {"SCHEMA=2", "SIGN=1", "SIGNACT=0", "TYPEMDTE=2", "TYPEPREL=2", "CREAICS=0", "CREADEB=1", "ACTIVDEB=1", "CONVIBAN=0",
            "DEDUCBIC=0", "CREACODE=0", "PRESRUM=1", "ABSRUM=0", "MODIMP=1", "MODCREAN=0", "MODICS=0", "MODRUM=0", "MODBANKDEB=1", "MODIBANDEB=1"}
        ' VB names ignore case, so the local request hides the module's Request function; the
        ' module name Db is needed to call it here.
        Dim request As MANDATE.REQUESTDATA = Db.Request(options)
        request("ICS") = ics.ToString()
        m.PARAMETERS().CreaOptImp(request)
        ' SaveModRejOptImp("1") sets the flag that the list shows as <modrej>.
        m.PARAMETERS().SaveModRejOptImp("1")
        Dim xml As String = m.PARAMETERS().ListOptImp("1", "20")
        Assert.Contains("<modrej>1</modrej>", xml)
        Assert.Contains("<IDICS>" & ics & "</IDICS><LABEL><![CDATA[FR72ZZZ123456]]></LABEL><DBSCHEMA>2</DBSCHEMA>", xml)
        ' The same request is reused for ModOptImp with only SCHEMA changed, and the view's
        ' DBSCHEMA follows that change.
        request("SCHEMA") = "0"
        m.PARAMETERS().ModOptImp(request)
        Assert.Contains("<DBSCHEMA>0</DBSCHEMA>", m.PARAMETERS().ViewOptImp("MOD", ics.ToString(), Db.Request()))
        m.PARAMETERS().DelOptImp(Db.Request("NB_REF=µREF_" & ics & "=" & ics, "NB_REF_ALL=AUCUN", "NB_REF_RMV=NONE"))
        Assert.Contains("<numelmt>0</numelmt>", m.PARAMETERS().ListOptImp("1", "20"))
    End Sub

    ''' <summary>
    ''' The second URL contains an apostrophe, so its insert has to go through quoting. The list
    ''' gives each URL a hex id; the regex takes the id of the second one, and deleting it leaves
    ''' one entry.
    ''' </summary>
    <Fact>
    Public Sub ManagesBaseUrls()
        Dim m As Object = NewMandate("PURL")
        m.PARAMETERS().CreaBaseUrl(Request("URLBASE=https://docs.example.org/"))
        m.PARAMETERS().CreaBaseUrl(Request("URLBASE=https://pdf.example.org/it's/"))
        Dim xml As String = m.PARAMETERS().LstBaseUrl("1", "20")
        Dim id As String = Text.RegularExpressions.Regex.Match(xml, "<id>([0-9A-F]+)</id><url><!\[CDATA\[https://pdf").Groups(1).Value
        ' The number after µREF_ is 1, not the id; the hex id is the value after the '='.
        m.PARAMETERS().DelBaseUrl(Request("NB_REF=µREF_1=" & id, "NB_REF_ALL=AUCUN", "NB_REF_RMV=NONE"))
        xml = m.PARAMETERS().LstBaseUrl("1", "20")
        Assert.Contains("<numelmt>1</numelmt>", xml)
        Assert.Contains("https://docs.example.org/", xml)
    End Sub

    ''' <summary>
    ''' DATA holds a query string of its own. Request splits only at the first '=', so DATA keeps
    ''' listselected=1,2&amp;FIELD1NEW=ABC whole, and the view shows FIELD1NEW again. ModRum with
    ''' comptype=0 and an empty DATA stores COMPTYPE 0.
    ''' </summary>
    <Fact>
    Public Sub ManagesTheRumComposition()
        Dim m As Object = NewMandate("PRUM")
        m.PARAMETERS().CreaRum(Request("CREANRUM=PRUM", "comptype=1", "DATA=listselected=1,2&FIELD1NEW=ABC"))
        Assert.Contains("<id>PRUM</id><lab><![CDATA[Entity PRUM]]></lab><compo>1</compo>", m.PARAMETERS().ListRum("1", "20"))
        Assert.Contains("<FIELD1NEW><![CDATA[ABC]]></FIELD1NEW>", m.PARAMETERS().ViewRum("MOD", "PRUM", Request()))
        m.PARAMETERS().ModRum(Request("CREANRUM=PRUM", "comptype=0", "DATA="))
        Assert.Equal(0, CInt(Scalar("SELECT COMPTYPE FROM MDTECOMPRUM WHERE VPNAME = 'PRUM'")))
    End Sub

    <Fact>
    Public Sub SavesPdfOptions()
        Dim m As Object = NewMandate("PPDF")
        ' The four flags set to 1 are expected side by side in the view's XML, while OPACH and
        ' OPAVP are sent as 0.
        m.PARAMETERS().SaveOptPdf(Request("OPACH=0", "OPATR=1", "OPASP=1", "OPAVP=0", "CKNDE=1", "CKADE=1"))
        Dim xml As String = m.PARAMETERS().ViewOptPdf()
        Assert.Contains("<OPATR>1</OPATR><OPASP>1</OPASP><CKNDE>1</CKNDE><CKADE>1</CKADE>", xml)
    End Sub

    ''' <summary>
    ''' Settings are keyed by ICS. They are created, then modified with only WORKSPACE changed,
    ''' which the list shows. The view keeps MAXNBRESIGN, and deleting by the ICS id leaves none.
    ''' </summary>
    <Fact>
    Public Sub ManagesElectronicSignatureSettings()
        Dim m As Object = NewMandate("PSIG")
        Dim ics As Integer = NewIcs(m)
        Dim request As MANDATE.REQUESTDATA = Db.Request("ICS=" & ics, "WORKSPACE=ws", "APPID=app", "SERVERID=s1", "SPARID=sp", "APPURLROOT=https://sign.example.org",
            "PSMCONNURL=https://psm.example.org", "CERTAUTHFILE=authent.p12", "CERTAUTHPWD=pw", "CERTSIGNFILE=sign.p12", "CERTSIGNPWD=pw",
            "MDTEREFUSSIGNCHOICE=1", "MDTEEXPSIGNCHOICE=1", "MDTEERRSIGNCHOICE=1", "MAXNBRESIGN=3", "URLRETURN=https://ret.example.org",
            "RANAME=RA", "SIGNELECTWHERE=Paris", "ACTIVESIGN=1", "SIGNX=10", "SIGNY=10", "SIGNW=100", "SIGNH=40")
        m.PARAMETERS().CreaSignElect(request)
        request("WORKSPACE") = "ws2"
        m.PARAMETERS().ModSignElect(request)
        Assert.Contains("<id>" & ics & "</id><lab>FR72ZZZ123456</lab><workspace><![CDATA[ws2]]></workspace>", m.PARAMETERS().ListSignElect("1", "20"))
        Assert.Contains("<MAXNBRESIGN>3</MAXNBRESIGN>", m.PARAMETERS().ViewSignElect("MOD", ics.ToString(), Db.Request()))
        m.PARAMETERS().DelSignElect(Db.Request("NB_REF=µREF_" & ics & "=" & ics, "NB_REF_ALL=AUCUN", "NB_REF_RMV=NONE"))
        Assert.Contains("<numelmt>0</numelmt>", m.PARAMETERS().ListSignElect("1", "20"))
    End Sub

End Class
