Imports System.IO
Imports System.Linq
Imports UglyToad.PdfPig

''' <summary>
''' The mandate PDF (form template and report), the electronic signature and its batch, the
''' signed PDF put by hand, and the imports, as the host calls them.
''' </summary>
Public Class PdfSignImportTests

    ' A 10x4 PNG, as the ICS screen hands a logo (base64, "+" written "*").
    Private Const LOGO As String = "iVBORw0KGgoAAAANSUhEUgAAAAoAAAAECAIAAAA4WjmaAAAAEklEQVR4nGP438CAB*GTo1gaAKd2O9nkiZfuAAAAAElFTkSuQmCC"

    ''' <summary>
    ''' Reads a mandate's stored PDF column as bytes. It is used to check generated PDFs and as the
    ''' content of the files that the sign and import tests hand back.
    ''' </summary>
    Private Shared Function Pdf(ByVal p_iId As Integer) As Byte()
        Return DirectCast(Scalar("SELECT PDF FROM MDTMASTER WHERE IDMANDAT = " & p_iId), Byte())
    End Function

    ''' <summary>
    ''' Joins each page's words with spaces and the pages with line feeds, so assertions match
    ''' phrases wherever they sit on the page. Text printed letter by letter comes out with spaces
    ''' between the letters.
    ''' </summary>
    Private Shared Function PdfText(ByVal p_aPdf As Byte()) As String
        Using l_oDoc As PdfDocument = PdfDocument.Open(p_aPdf)
            Return String.Join(vbLf, l_oDoc.GetPages().Select(Function(p) String.Join(" ", p.GetWords().Select(Function(w) w.Text))))
        End Using
    End Function

    Private Shared Function TempDir() As String
        ' A GUID in "N" form gives a new folder on each call. The trailing separator lets callers
        ' append file names directly.
        Dim l_strDir As String = Path.Combine(Path.GetTempPath(), "mdte-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(l_strDir)
        Return l_strDir & Path.DirectorySeparatorChar
    End Function

    ' An install folder with the report and the two test certificates (password "pw") in MdteCertif.
    Private Shared Function SignInstall() As String
        Dim l_strDir As String = TempDir()
        File.Copy(InstallPath() & "MANDAT.RPT", l_strDir & "MANDAT.RPT")
        ' InstallPath ends with a separator, so the first GetDirectoryName only drops it. For
        ' /r/005_MANDATE/install/ the calls give /r/005_MANDATE/install, then /r/005_MANDATE, then
        ' /r, where scripts/mdtecertif.sh is looked up.
        Dim l_strScript As String = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(Path.GetDirectoryName(InstallPath()))), "scripts", "mdtecertif.sh")
        ' The script gets the MdteCertif folder and the password, each quoted for paths with
        ' spaces. The test waits for it and requires exit code 0, so a signing test stops here if
        ' the certificates were not made.
        Dim l_oProc As Process = Process.Start(New ProcessStartInfo("bash", """" & l_strScript & """ """ & l_strDir & "MdteCertif"" pw") With {.UseShellExecute = False})
        l_oProc.WaitForExit()
        Assert.Equal(0, l_oProc.ExitCode)
        Return l_strDir
    End Function

    ' The e-signature settings of the ICS and the request the signing screen sends for mandate p_iId.
    Private Shared Function SignRequest(ByVal p_oMandate As Object, ByVal p_iIcs As Integer, ByVal p_iId As Integer, ByVal p_strPhone As String, ByRef p_strFile As String) As MANDATE.REQUESTDATA
        ' AbsoluteUri turns the fresh temp path into a file URI. The same value goes into the
        ' settings row and into PSM_CONNECTOR_URL.
        Dim l_strConnector As String = New Uri(TempDir() & "psm").AbsoluteUri
        ' MAXNBRESIGN starts at 5; the signing test expects 4 after one Sign.
        Exec("INSERT INTO MDTESIGNELECT (IDICS, VPNAME, WORKSPACE, APPID, SERVERID, PSMCONNURL, CERTAUTHFILE, CERTAUTHPWD, CERTSIGNFILE, CERTSIGNPWD, MAXNBRESIGN) VALUES (" &
             p_iIcs & ", '" & p_oMandate.EntityName & "', 'MDTE', 'app', 'srv', '" & l_strConnector & "', 'authent.p12', 'pw', 'sign.p12', 'pw', 5)")
        ' The mandate's current PDF is written to a temp file. Its path goes out through p_strFile
        ' and SIGN_FILE_PATH, so a test can later compare the stored PDF with it.
        p_strFile = TempDir() & "mandate.pdf"
        File.WriteAllBytes(p_strFile, Pdf(p_iId))
        ' The workspace, app, server, connector, certificate names and passwords repeat the
        ' settings row. The phone is a parameter so that one test can pass an empty one.
        Return Request("IDMANDAT=" & p_iId, "IDICS=" & p_iIcs, "P12_AUTHENT_PATH=authent.p12", "P12_AUTHENT_PWD=pw", "P12_SIGN_PATH=sign.p12", "P12_SIGN_PWD=pw",
                       "APPROVAL_URL_ROOT=http://127.0.0.1/approval", "PSM_CONNECTOR_URL=" & l_strConnector, "WORKSPACE=MDTE", "APPID=app", "SERVID=srv", "SPAREID=",
                       "OTP_SMS_PHONE=" & p_strPhone, "OTP_SMS_TEXT=Code:", "SIGN_FILE_NAME=mandate.pdf", "SIGN_FILE_PATH=" & p_strFile, "SIGN_FILE_DESC=Mandate",
                       "URLRETURN=http://127.0.0.1/back", "RANAME=RA", "USEREMAIL=d1@example.org", "USERNAME=Debtor One", "USERLOC=Lyon",
                       "SIGN_X=10", "SIGN_Y=10", "SIGN_W=100", "SIGN_H=40")
    End Function

    ''' <summary>
    ''' An MDTOPTPDF row with only FVERIFPDF set selects the form template. The expected IBAN is FR,
    ''' then 76, then D1's BENEF_RIB. iTextSharp must find no form fields left in the stored PDF.
    ''' </summary>
    <Fact>
    Public Sub CreatesTheMandatePdfFromTheFormTemplate()
        Dim m As Object = NewMandate("TPFORM")
        Exec("INSERT INTO MDTOPTPDF (FEMPTY, FENG, FSIMPLE, FSELECT, FVERIFPDF, VPNAME) VALUES (0, 0, 0, '', 1, 'TPFORM')")
        Dim id As Integer = NewMdt(m, NewIcs(m), "D1", "PAYEUR_TELEPHONE=+33600000000")
        Dim text As String = PdfText(Pdf(id))
        Assert.Contains("MANDATE (form)", text)
        Assert.Contains(CStr(Scalar("SELECT REFERENCE FROM MDTMASTER WHERE IDMANDAT = " & id)), text)
        Assert.Contains("Debtor One", text)
        Assert.Contains("FR7630006000011234567890189", text)
        Assert.Contains("A G R I F R P P", text)
        Assert.Empty(New iTextSharp.text.pdf.PdfReader(Pdf(id)).AcroFields.Fields)
    End Sub

    ''' <summary>
    ''' The ICS is created with RPTLOGO, so page 1 must hold exactly one image. The creditor address
    ''' line joins SIGN_ENT's ADRESSE1, CODE_POSTAL and VILLE with spaces, then " - " and CODEPAYS.
    ''' The language is NewMdt's INFOCPLTLANG.
    ''' </summary>
    <Fact>
    Public Sub CreatesTheMandatePdfFromTheReportWithTheIcsLogo()
        Dim m As Object = NewMandate("TPRPT")
        m.ICS().Create(Request("CREAN=TPRPT", "COUNTRY=FR", "KEY=72", "CODE=ZZZ", "ID=123456", "USEDEFAULT=1", "RPTLOGO=" & LOGO))
        Dim id As Integer = NewMdt(m, CInt(Scalar("SELECT MAX(IDICS) FROM ICS WHERE VPNAME = 'TPRPT'")), "D1")
        Dim text As String = PdfText(Pdf(id))
        Assert.Contains("SEPA DIRECT DEBIT MANDATE (CORE)", text)
        Assert.Contains("Debtor: Debtor One", text)
        Assert.Contains("Creditor address: 1 rue de la Paix 75002 Paris - FR", text)
        Assert.Contains("Language: 1036", text)
        Using l_oDoc As PdfDocument = PdfDocument.Open(Pdf(id))
            Assert.Single(l_oDoc.GetPage(1).GetImages())
        End Using
    End Sub

    <Fact>
    Public Sub TheOtherGenerationModeRunsTheReportOnTheFormatServer()
        Dim m As Object = NewMandate("TPAPI")
        Dim ics As Integer = NewIcs(m)
        Dim mdt As Object = m.MDT()
        ' GenPdfMode is set on the object kept in mdt, and Create is called on that same object,
        ' so the mode applies to it.
        mdt.GenPdfMode = 1
        ' Without CALRUM the given REF is stored as the RUM, and SCHEMA=1 gives the B2B title.
        mdt.Create(Request("REF=RUM-API-1", "SCHEMA=1", "ICS=" & ics, "CREAN=TPAPI", "PAYEUR=D2", "TYPERECUR=0", "DATEMIGROPT=0", "INFOCPLTLANG=1031"))
        Dim text As String = PdfText(Pdf(CInt(Scalar("SELECT MAX(IDMANDAT) FROM MDTMASTER WHERE VPNAME = 'TPAPI'"))))
        Assert.Contains("SEPA DIRECT DEBIT MANDATE (B2B)", text)
        Assert.Contains("RUM-API-1", text)
        Assert.Contains("Language: 1031", text)
    End Sub

    <Fact>
    Public Sub InsertPdfBatchFillsTheMissingPdfs()
        Dim m As Object = NewMandate("TPBAT")
        Dim ics As Integer = NewIcs(m)
        Dim id1 As Integer = NewMdt(m, ics, "D1")
        Dim id2 As Integer = NewMdt(m, ics, "D2")
        ' Both PDFs are cleared and the last action is reset to 1, so the batch has work to do for
        ' both.
        Exec("UPDATE MDTMASTER SET PDF = NULL, ID_LAST_ACTION = 1 WHERE VPNAME = 'TPBAT'")
        Dim warning As String = Nothing
        ' The assertion accepts 2 or more processed mandates. A failure would show in warning as a
        ' [Mandat:<id>] entry, and afterwards both rows must hold a PDF with last action 17.
        Assert.True(m.MDT().InsertPdfBatch(warning) >= 2)
        Assert.DoesNotContain("[Mandat:" & id1 & "]", warning)
        Assert.Contains("Debtor: Debtor Two", PdfText(Pdf(id2)))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM MDTMASTER WHERE VPNAME = 'TPBAT' AND PDF IS NOT NULL AND ID_LAST_ACTION = 17")))
    End Sub

    ''' <summary>
    ''' SignInstall supplies the certificates. Sign returns a token of three ';'-separated parts
    ''' stored in SIGNINFO; the last action becomes 18 and MAXNBRESIGN drops from 5 to 4.
    ''' GetSignPdfBatch then collects the signed PDF: status 8, last action 10, and the stored PDF
    ''' equals the file that SignRequest wrote.
    ''' </summary>
    <Fact>
    Public Sub SignsAMandateThenTheBatchStoresItsSignedPdf()
        Dim m As Object = NewMandate("TPSIGN")
        m.InstallPath = SignInstall()
        Dim ics As Integer = NewIcs(m)
        Dim id As Integer = NewMdt(m, ics, "D1")
        Dim file As String = Nothing
        Dim token As String = m.MDT().Sign(SignRequest(m, ics, id, "+33600000000", file))
        Assert.Equal(token, Scalar("SELECT SIGNINFO FROM MDTMASTER WHERE IDMANDAT = " & id))
        Assert.Equal(3, token.Split(";"c).Length)
        Assert.Equal(18, CInt(Scalar("SELECT ID_LAST_ACTION FROM MDTMASTER WHERE IDMANDAT = " & id)))
        Assert.Equal(4, CInt(Scalar("SELECT MAXNBRESIGN FROM MDTESIGNELECT WHERE VPNAME = 'TPSIGN'")))

        Dim warning As String = Nothing
        Assert.True(m.MDT().GetSignPdfBatch(warning) >= 1)
        Assert.DoesNotContain("[Mandat:" & id & "]", warning)
        Assert.Equal(8, CInt(Scalar("SELECT STATUS FROM MDTMASTER WHERE IDMANDAT = " & id)))
        Assert.Equal(10, CInt(Scalar("SELECT ID_LAST_ACTION FROM MDTMASTER WHERE IDMANDAT = " & id)))
        Assert.Equal(IO.File.ReadAllBytes(file), Pdf(id))
    End Sub

    ''' <summary>
    ''' The first mandate is signed with an empty phone, the second gets a made-up SIGNINFO, and the
    ''' settings row is moved to another entity. The first batch warns that the settings are
    ''' missing. Once they are restored, the second batch reports each mandate's failure, and no
    ''' mandate reaches status 8.
    ''' </summary>
    <Fact>
    Public Sub AFailedSignatureOrMissingSettingsOnlyWarn()
        Dim m As Object = NewMandate("TPSGKO")
        m.InstallPath = SignInstall()
        Dim ics As Integer = NewIcs(m)
        Dim id As Integer = NewMdt(m, ics, "D1")
        Dim other As Integer = NewMdt(m, ics, "D2")
        Dim file As String = Nothing
        m.MDT().Sign(SignRequest(m, ics, id, "", file))
        Exec("UPDATE MDTMASTER SET SIGNINFO = '2;t;x' WHERE IDMANDAT = " & other)
        Exec("UPDATE MDTESIGNELECT SET VPNAME = 'NOBODY' WHERE VPNAME = 'TPSGKO'")
        Dim warning As String = Nothing
        m.MDT().GetSignPdfBatch(warning)
        Assert.Contains("[Mandat:" & id & "] IDS_MDTESIGNELECT_NOT_FOUND", warning)
        Exec("UPDATE MDTESIGNELECT SET VPNAME = 'TPSGKO' WHERE VPNAME = 'NOBODY'")
        m.MDT().GetSignPdfBatch(warning)
        ' [^$]* matches any run of characters without a '$', so the message may follow any text
        ' after the mandate tag.
        Assert.Matches("\[Mandat:" & id & "\] [^$]*Operation was not successful", warning)
        Assert.Contains("[Mandat:" & other & "] PS Exception", warning)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM MDTMASTER WHERE VPNAME = 'TPSGKO' AND STATUS = 8")))
    End Sub

    ''' <summary>
    ''' InsertPdfSign without MDTEACT stores the bytes of PDFFILE with the signing date and place:
    ''' status 8, last action 10. MDTEACT=REL needs a SIGNINFO, set just before, and leads to status
    ''' 6 and action 26 with SIGNINFO cleared. ANN then gives status 2 and action 3.
    ''' </summary>
    <Fact>
    Public Sub RecordsRelaunchesAndCancelsASignedPdf()
        Dim m As Object = NewMandate("TPINS")
        Dim id As Integer = NewMdt(m, NewIcs(m), "D1")
        Dim file As String = TempDir() & "signed.pdf"
        IO.File.WriteAllBytes(file, Pdf(id))
        Exec("UPDATE MDTMASTER SET PDF = NULL WHERE IDMANDAT = " & id)
        ' DATESIGN is read month first, as the DATE(DATE_SIGN) check shows.
        m.MDT().InsertPdfSign(Request("IDMDTE=" & id, "PDFFILE=" & file, "DATESIGN=12/05/2026", "DATESIGNWHERE=Lyon"))
        Assert.Equal("8;10;2026-12-05;Lyon", Scalar("SELECT CONCAT_WS(';', STATUS, ID_LAST_ACTION, DATE(DATE_SIGN), DATE_SIGN_WHERE) FROM MDTMASTER WHERE IDMANDAT = " & id))
        Assert.Equal(IO.File.ReadAllBytes(file), Pdf(id))

        Exec("UPDATE MDTMASTER SET SIGNINFO = '2;t;o' WHERE IDMANDAT = " & id)
        m.MDT().InsertPdfSign(Request("IDMDTE=" & id, "MDTEACT=REL"))
        ' CONCAT_WS skips NULL arguments, so IFNULL turns a cleared SIGNINFO into the empty field
        ' after the final ';'.
        Assert.Equal("6;26;", Scalar("SELECT CONCAT_WS(';', STATUS, ID_LAST_ACTION, IFNULL(SIGNINFO, '')) FROM MDTMASTER WHERE IDMANDAT = " & id))
        m.MDT().InsertPdfSign(Request("IDMDTE=" & id, "MDTEACT=ANN"))
        Assert.Equal("2;3", Scalar("SELECT CONCAT_WS(';', STATUS, ID_LAST_ACTION) FROM MDTMASTER WHERE IDMANDAT = " & id))
    End Sub

    ''' <summary>
    ''' BasCoreToB2B must create a separate mandate with SCHEMASDD 1, whose PDF carries the B2B
    ''' title. goAsync, passed in as True, must come back False.
    ''' </summary>
    <Fact>
    Public Sub TurnsCoreMandatesIntoB2BWithTheirPdf()
        Dim m As Object = NewMandate("TPB2B")
        Dim id As Integer = NewMdt(m, NewIcs(m), "D1")
        Dim goAsync As Boolean = True
        m.MDT().BasCoreToB2B(Request("NB_REF=µREF_" & id & "=" & id, "NB_REF_RMV=NONE", "NB_REF_ALL=AUCUN", "NB_REF_RQ="), goAsync, False)
        Assert.False(goAsync)
        Dim b2b As Integer = CInt(Scalar("SELECT MAX(IDMANDAT) FROM MDTMASTER WHERE VPNAME = 'TPB2B' AND SCHEMASDD = 1"))
        Assert.NotEqual(id, b2b)
        Assert.Contains("SEPA DIRECT DEBIT MANDATE (B2B)", PdfText(Pdf(b2b)))
    End Sub

    ' One mandate of the import file: ICS FR72ZZZ123456 of the entity, debtor code/name/IBAN/BIC.
    Private Shared Function MdtXml(ByVal p_strVp As String, ByVal p_strRum As String, ByVal p_strCode As String, ByVal p_strName As String,
                                   ByVal p_strIban As String, ByVal p_strBic As String, Optional ByVal p_strType As String = "NEW",
                                   Optional ByVal p_strTypeModif As String = "") As String
        ' Builds one <mandate> element. The RUM appears in both key and data,
        ' refmdt_beforemigration is "OLD-" plus the RUM, and typemodif defaults to empty. The two
        ' address lines are sent as written, the second starting with ", ", and the import joins
        ' them into BENEF_ADDRESS.
        Return "<mandate><key><ics><creditor>" & p_strVp & "</creditor><country>FR</country><key>72</key><business_code>ZZZ</business_code><id_ics>123456</id_ics></ics>" &
               "<rum>" & p_strRum & "</rum><typemodif>" & p_strTypeModif & "</typemodif></key><data><debtor><code>" & p_strCode & "</code><name>" & p_strName & "</name>" &
               "<address><line>5 rue Neuve</line><line>, Bat B</line></address><postalcode>33000</postalcode><town>Bordeaux</town><country>FR</country>" &
               "<account_IBAN>" & p_strIban & "</account_IBAN><bank_BIC_code>" & p_strBic & "</bank_BIC_code></debtor>" &
               "<rum>" & p_strRum & "</rum><refmdt_beforemigration>OLD-" & p_strRum & "</refmdt_beforemigration><scheme>CORE</scheme><creditor>" & p_strVp & "</creditor>" &
               "<caracteristics><signature><date>12/02/2026</date><place>Bordeaux</place></signature><dd_type>RECUR</dd_type><mandate_type>" & p_strType & "</mandate_type>" &
               "<migration_date>12/01/2026</migration_date></caracteristics><additional_information><form_langage>FR</form_langage></additional_information></data></mandate>"
    End Function

    Private Shared Function XmlFile(ByVal p_strRoot As String, ParamArray p_aItems() As String) As String
        ' Each call gets its own temp folder, so files written by earlier calls in the same test
        ' are left untouched.
        Dim l_strFile As String = TempDir() & "import.xml"
        File.WriteAllText(l_strFile, "<?xml version=""1.0"" encoding=""UTF-8""?><" & p_strRoot & ">" & String.Concat(p_aItems) & "</" & p_strRoot & ">")
        Return l_strFile
    End Function

    ' Import options of the entity: every scheme and type, debtors created (valid) and updated.
    Private Shared Sub ImportOptions(ByVal p_strVp As String)
        ' IDICS NULL gives options for the whole entity. DBSIGN is 0 here, and the signed-import
        ' test switches it on afterwards. NewMandate removes this row, since MDTEOPTIMP is in its
        ' table list.
        Exec("INSERT INTO MDTEOPTIMP (IDICS, VPNAME, DBSIGN, DBSIGNACT, DBSCHEMA, DBTYPEMDTE, DBTYPEPREL, DBCREAICS, DBCREADEB, DBACTIVDEB, DBCREACODE, DBPRESRUM, DBABSRUM, DBMODIMP) " &
             "VALUES (NULL, '" & p_strVp & "', 0, 0, 2, 2, 2, 0, 1, 1, 0, 1, 0, 0)")
    End Sub

    ''' <summary>
    ''' D1 already exists, D3 is a new debtor, and the third mandate has no debtor code, IBAN or
    ''' BIC. Expected: 2 created, 0 modified, and 1 rejected with BENEF_ERROR at r="3", its place in
    ''' the file. D3's BENEF_RIB is its IBAN without the first four characters, so
    ''' FR7610107001011234567890129 gives 10107001011234567890129. ok.xml holds one item per
    ''' accepted mandate.
    ''' </summary>
    <Fact>
    Public Sub ImportsMandatesTwoGoodAndOneRejected()
        Dim m As Object = NewMandate("TPIMP")
        NewIcs(m)
        ImportOptions("TPIMP")
        Dim dir As String = TempDir()
        Dim crea As Integer, modif As Integer, rej As Integer
        Assert.True(m.MDT().Import(dir & "rej.xml", dir & "ok.xml", crea, modif, rej,
                       XmlFile("mandate_list", MdtXml("TPIMP", "IMP-1", "D1", "Debtor One", "FR7630006000011234567890189", "AGRIFRPP"),
                                               MdtXml("TPIMP", "IMP-2", "D3", "Debtor Three", "FR7610107001011234567890129", "BREDFRPP"),
                                               MdtXml("TPIMP", "IMP-3", "", "Nobody", "", ""))))
        Assert.Equal({2, 0, 1}, {crea, modif, rej})
        Assert.Equal("IMP-1,IMP-2", Scalar("SELECT GROUP_CONCAT(REFERENCE ORDER BY REFERENCE) FROM MDTMASTER WHERE VPNAME = 'TPIMP' AND SOURCE = 1"))
        Assert.Equal("Debtor Three;5 rue Neuve, Bat B;10107001011234567890129;BREDFRPP;2;1", Scalar("SELECT CONCAT_WS(';', BENEF_LABEL, BENEF_ADDRESS, BENEF_RIB, BENEF_BIC_CODE, TYPE, VALIDTIERS) FROM BENEF WHERE VPNAME = 'TPIMP' AND BENEF_NAME = 'D3'"))
        Dim report As String = File.ReadAllText(dir & "rej.xml")
        Assert.Matches("<item m=""BENEF_ERROR"" r=""3"">", report)
        Assert.Contains("<m_ref><![CDATA[IMP-3]]></m_ref>", report)
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(File.ReadAllText(dir & "ok.xml"), "<item r=").Count)
    End Sub

    <Fact>
    Public Sub DebtorRightsDecideWhetherTheImportCreatesOrUpdatesTheDebtor()
        Dim m As Object = NewMandate("TPRGT")
        NewIcs(m)
        ImportOptions("TPRGT")
        ' Setting CREA to 0 takes the create right away from the importing user.
        Exec("UPDATE MDTEMODCREABENEF SET CREA = 0 WHERE VUNAME = 'TPRGTU'")
        Dim dir As String = TempDir()
        Dim crea As Integer, modif As Integer, rej As Integer
        ' No right to create: the unknown debtor D3 rejects its mandate; D1 is updated, bank details only for DEBTOR.
        m.MDT().Import(dir & "rej.xml", dir & "ok.xml", crea, modif, rej,
                       XmlFile("mandate_list", MdtXml("TPRGT", "RGT-1", "D3", "Debtor Three", "FR7610107001011234567890129", "BREDFRPP"),
                                               MdtXml("TPRGT", "RGT-2", "D1", "Renamed One", "FR7610107001011234567890129", "BREDFRPP", "NEW", "DEBTOR")))
        Assert.Equal(1, rej)
        Assert.Contains("<item m=""BENEF_ERROR"" r=""1"">", File.ReadAllText(dir & "rej.xml"))
        Assert.Null(Scalar("SELECT BENEF_NAME FROM BENEF WHERE VPNAME = 'TPRGT' AND BENEF_NAME = 'D3'"))
        Assert.Equal("Debtor One;10107001011234567890129;BREDFRPP", Scalar("SELECT CONCAT_WS(';', BENEF_LABEL, BENEF_RIB, BENEF_BIC_CODE) FROM BENEF WHERE VPNAME = 'TPRGT' AND BENEF_NAME = 'D1'"))
        ' A plain update of D1, without DEBTOR, renames the debtor and sets its RIB back to the
        ' first account.
        m.MDT().Import(dir & "rej.xml", dir & "ok.xml", crea, modif, rej,
                       XmlFile("mandate_list", MdtXml("TPRGT", "RGT-3", "D1", "Renamed One", "FR7630006000011234567890189", "AGRIFRPP")))
        Assert.Equal("Renamed One;30006000011234567890189", Scalar("SELECT CONCAT_WS(';', BENEF_LABEL, BENEF_RIB) FROM BENEF WHERE VPNAME = 'TPRGT' AND BENEF_NAME = 'D1'"))
    End Sub

    <Fact>
    Public Sub MigratesMandates()
        Dim m As Object = NewMandate("TPMIG")
        NewIcs(m)
        ImportOptions("TPMIG")
        Dim dir As String = TempDir()
        Dim crea As Integer, modif As Integer, rej As Integer
        ' The MIGRATE mandate type makes the import store refmdt_beforemigration in REFBEFMIGR and
        ' set DATE_MIGR_FLAG to 1.
        m.MDT().Migrate(dir & "rej.xml", dir & "ok.xml", crea, modif, rej,
                        XmlFile("mandate_list", MdtXml("TPMIG", "MIG-1", "D1", "Debtor One", "FR7630006000011234567890189", "AGRIFRPP", "MIGRATE")))
        Assert.Equal(1, crea)
        Assert.Equal("MIG-1;OLD-MIG-1;1", Scalar("SELECT CONCAT_WS(';', REFERENCE, REFBEFMIGR, DATE_MIGR_FLAG) FROM MDTMASTER WHERE VPNAME = 'TPMIG'"))
    End Sub

    <Fact>
    Public Sub ImportsSignedMandates()
        Dim m As Object = NewMandate("TPISG")
        ' An empty CALRUM keeps SIG-1 as the RUM, which is the value the import item is matched
        ' on.
        Dim id As Integer = NewMdt(m, NewIcs(m), "D1", "CALRUM=", "REF=SIG-1")
        Dim signed As Byte() = Pdf(id)
        ' The signed PDF is fetched over HTTP: a listener on this machine hands it out.
        Dim port As Integer = New Random().Next(20000, 40000)
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' The task answers one request with the stored PDF bytes, whatever the path, then closes
        ' the response.
        Threading.Tasks.Task.Run(Sub()
                                     Dim ctx As Net.HttpListenerContext = listener.GetContext()
                                     ctx.Response.OutputStream.Write(signed, 0, signed.Length)
                                     ctx.Response.Close()
                                 End Sub)
        Dim item As String = "<mandate><key><ics><creditor>TPISG</creditor><country>FR</country><key>72</key><business_code>ZZZ</business_code><id_ics>123456</id_ics></ics><rum>{0}</rum></key>" &
                             "<data><urlsignedpdf>http://127.0.0.1:" & port & "/signed.pdf</urlsignedpdf><datesign>12/05/2026</datesign><placesign>Lyon</placesign></data></mandate>"
        ' Only a mandate waiting for the debtor's signature (status 7) takes a signed PDF.
        Exec("UPDATE MDTMASTER SET PDF = NULL, STATUS = 7 WHERE IDMANDAT = " & id)
        ImportOptions("TPISG")
        ' DBSIGN is switched on only after ImportOptions has inserted the row with 0.
        Exec("UPDATE MDTEOPTIMP SET DBSIGN = 1 WHERE VPNAME = 'TPISG'")
        Dim dir As String = TempDir()
        Dim modif As Integer, rej As Integer
        ' String.Format fills {0} with the RUM. SIG-404 matches no mandate and is rejected, so 1
        ' is modified and 1 rejected.
        m.MDT().ImportSign(dir & "rej.xml", dir & "ok.xml", modif, rej, XmlFile("signed_mandate_list", String.Format(item, "SIG-1"), String.Format(item, "SIG-404")))
        Assert.Equal({1, 1}, {modif, rej})
        Assert.Equal(8, CInt(Scalar("SELECT STATUS FROM MDTMASTER WHERE IDMANDAT = " & id)))
        ' The listener is stopped only after the import has fetched the file.
        listener.Stop()
        Assert.Equal(signed, Pdf(id))
        Assert.Contains("SIG-404", File.ReadAllText(dir & "rej.xml"))
    End Sub

    <Fact>
    Public Sub ImportsCreditorIdentifiers()
        Dim m As Object = NewMandate("TPICS")
        ' CTRLKEY is not in NewMandate's cleanup list, so the test deletes its own row first.
        Exec("DELETE FROM CTRLKEY WHERE VPNAME = 'TPICS'", "INSERT INTO CTRLKEY (VPNAME, IDKEY, STATUS) VALUES ('TPICS', 6, 1)")
        Dim item As String = "<ics><creditor>TPICS</creditor><country>FR</country><key>{0}</key><business_code>ZZZ</business_code><id_beforemigration>123456</id_beforemigration><id_ics>{1}</id_ics><default_entity_ics>{2}</default_entity_ics></ics>"
        Dim dir As String = TempDir()
        Dim crea As Integer, modif As Integer, rej As Integer
        ' Three ICS are imported: key 72 as the default, key 19, and key 00. The one with key 00
        ' is expected to be rejected with IDS_IMP_ICS_ERR11, and IDCREAN holds the id_ics values
        ' of the other two.
        Assert.True(m.ICS().Import(dir & "rej.xml", dir & "ok.xml", crea, modif, rej,
                       XmlFile("ics_list", String.Format(item, "72", "123456", "1"), String.Format(item, "19", "654321", "0"), String.Format(item, "00", "111111", "0"))))
        Assert.Equal({2, 1}, {crea, rej})
        Assert.Equal("123456,654321", Scalar("SELECT GROUP_CONCAT(IDCREAN ORDER BY IDCREAN) FROM ICS WHERE VPNAME = 'TPICS'"))
        Assert.Contains("IDS_IMP_ICS_ERR11", File.ReadAllText(dir & "rej.xml"))
    End Sub

    <Fact>
    Public Sub ImportsUsages()
        Dim m As Object = NewMandate("TPUSE")
        NewMdt(m, NewIcs(m), "D1", "CALRUM=", "REF=USE-1")
        ' The usage names its mandate by ICS parts and RUM, and the sequence FIRST is stored as
        ' SEQ 1.
        Dim item As String = "<use><mandate><ics><country>FR</country><key>72</key><business_code>ZZZ</business_code><id_ics>123456</id_ics></ics><rum>{0}</rum></mandate>" &
                             "<transaction><sequence>FIRST</sequence><reference>{1}</reference><date>12/10/2026</date><date_crea>12/09/2026 10:00:00</date_crea></transaction></use>"
        Dim dir As String = TempDir()
        Dim crea As Integer, modif As Integer, rej As Integer
        ' USE-404 matches no mandate, so TRN-2 is rejected while TRN-1 is stored.
        Assert.True(m.USR().Import(dir & "rej.xml", dir & "ok.xml", crea, modif, rej, XmlFile("use_mandate_list", String.Format(item, "USE-1", "TRN-1"), String.Format(item, "USE-404", "TRN-2"))))
        Assert.Equal({1, 1}, {crea, rej})
        Assert.Equal("TRN-1;1", Scalar("SELECT CONCAT_WS(';', REFTRN, SEQ) FROM MDTEUTIL WHERE VPNAME = 'TPUSE'"))
        Assert.Contains("TRN-2", File.ReadAllText(dir & "rej.xml"))
    End Sub

End Class
