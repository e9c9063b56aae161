Imports System.IO

''' <summary>One test a job of MANDATE.MANDATE's sub-objects, as the host calls them.</summary>
Public Class MandateJobTests

    ''' <summary>
    ''' Creates two mandates under a fresh TLIST entity, one per debtor, and lists them three ways:
    ''' with no filter, with an extra SQL condition, and through a saved filter id. NewMandate first
    ''' deletes the entity's rows, so the &lt;numelmt&gt; counts stay exact when the test runs
    ''' again.
    ''' </summary>
    <Fact>
    Public Sub ListsAndSearchesMandates()
        Dim m As Object = NewMandate("TLIST")
        Dim ics As Integer = NewIcs(m)
        NewMdt(m, ics, "D1")
        NewMdt(m, ics, "D2")
        Dim xml As String = m.MDT().List("1", "20")
        Assert.Contains("<numelmt>2</numelmt>", xml)
        Assert.Contains("<payeur><![CDATA[D2]]></payeur>", xml)
        ' The sixth argument is a SQL fragment starting with " AND ", added to the list's
        ' conditions. "NONE" and "AUCUN" are the same strings the selection requests pass for
        ' NB_REF_RMV and NB_REF_ALL.
        xml = m.MDT().List("1", "20", "", "NONE", "AUCUN", " AND MDTMASTER.PAYEUR = 'D1'")
        Assert.Contains("<numelmt>1</numelmt>", xml)
        Assert.DoesNotContain("D2", xml)
        ' A saved search (ELEMENTPAY) of the user.
        Exec("DELETE FROM ELEMENTPAY WHERE IDFILTER = 9101", "INSERT INTO ELEMENTPAY (IDFILTER, NATURE, SELECTION) VALUES (9101, 1, 'MDTMASTER.PAYEUR in (''D2'')')")
        ' The saved filter id is the seventh argument, and the extra condition is left empty. The
        ' doubled quotes in the INSERT store the selection as MDTMASTER.PAYEUR in ('D2'). The
        ' DELETE before it lets a rerun reuse the fixed id 9101.
        xml = m.MDT().List("1", "20", "", "NONE", "AUCUN", "", 9101)
        Assert.Contains("<numelmt>1</numelmt>", xml)
        Assert.Contains("<payeur><![CDATA[D2]]></payeur>", xml)
    End Sub

    ''' <summary>
    ''' View runs in "MOD" mode with an empty request. The expected ICS label joins NewIcs's
    ''' COUNTRY, KEY, CODE and ID: FR + 72 + ZZZ + 123456. The payer label is the debtor code, " - "
    ''' and BENEF_LABEL, and the creditor city comes from the SIGN_ENT row that NewMandate inserts.
    ''' </summary>
    <Fact>
    Public Sub ViewsTheMandateForm()
        Dim m As Object = NewMandate("TVIEW")
        Dim id As Integer = NewMdt(m, NewIcs(m), "D1")
        Dim xml As String = m.MDT().View("MOD", id.ToString(), Request())
        Assert.Contains("<ICS_LABEL><![CDATA[FR72ZZZ123456]]></ICS_LABEL>", xml)
        Assert.Contains("<PAYEUR_LABEL><![CDATA[D1 - Debtor One]]></PAYEUR_LABEL>", xml)
        Assert.Contains("<CREAN_CITY><![CDATA[Paris]]></CREAN_CITY>", xml)
    End Sub

    ''' <summary>
    ''' INCOMP=OK creates the mandate as incomplete (status 3), and a PDF is still stored. Modif
    ''' then sends the whole form again, with MDTID naming the mandate, and REF and SCHEMA must land
    ''' in REFERENCE and SCHEMASDD.
    ''' </summary>
    <Fact>
    Public Sub CreatesAndModifiesAMandate()
        Dim m As Object = NewMandate("TMOD")
        Dim ics As Integer = NewIcs(m)
        Dim id As Integer = NewMdt(m, ics, "D1", "INCOMP=OK")
        Assert.Equal(3, CInt(Scalar("SELECT STATUS FROM MDTMASTER WHERE IDMANDAT = " & id)))
        Assert.StartsWith("%PDF", Text.Encoding.ASCII.GetString(DirectCast(Scalar("SELECT PDF FROM MDTMASTER WHERE IDMANDAT = " & id), Byte()), 0, 4))

        m.MDT().Modif(Request("MDTID=" & id, "REF=RUM-TMOD-1", "SCHEMA=1", "ICS=" & ics, "CREAN=TMOD", "PAYEUR=D1", "TYPERECUR=0",
                              "DATEMIGROPT=0", "INCOMP=OK", "INFOCPLTLANG=1036", "MOTIF=typing error"))
        Assert.Equal("RUM-TMOD-1", Scalar("SELECT REFERENCE FROM MDTMASTER WHERE IDMANDAT = " & id))
        Assert.Equal(1, CInt(Scalar("SELECT SCHEMASDD FROM MDTMASTER WHERE IDMANDAT = " & id)))
    End Sub

    ''' <summary>
    ''' NB_REF carries the checked rows as µREF_&lt;id&gt;=&lt;id&gt; pairs run together. Request
    ''' splits only at the first '=', so with ids 5 and 6 the value is µREF_5=5µREF_6=6. The second
    ''' argument is the new status, 0, and affected comes back by reference as the number of changed
    ''' mandates.
    ''' </summary>
    <Fact>
    Public Sub ChangesTheStatusOfSelectedMandates()
        Dim m As Object = NewMandate("TSTAT")
        Dim ics As Integer = NewIcs(m)
        Dim id1 As Integer = NewMdt(m, ics, "D1")
        Dim id2 As Integer = NewMdt(m, ics, "D2")
        Dim affected As Long = 0
        m.MDT().ChgStatus(Request("NB_REF=µREF_" & id1 & "=" & id1 & "µREF_" & id2 & "=" & id2, "NB_REF_ALL=AUCUN", "NB_REF_RMV=NONE", "CAUSE=checked"), 0, affected)
        Assert.Equal(2L, affected)
        Assert.Equal(0, CInt(Scalar("SELECT STATUS FROM MDTMASTER WHERE IDMANDAT = " & id2)))
        Assert.Equal("checked", Scalar("SELECT MOTIF_LAST_MODIF FROM MDTMASTER WHERE IDMANDAT = " & id1))
    End Sub

    ''' <summary>
    ''' Three incomplete mandates and one active one. Supp removes id1 alone, then DelMasse works on
    ''' the whole search (NB_REF_ALL=ALL) minus the unchecked id3. Of id2, id3 and active, id3 is
    ''' left out and active is not status 3, so only id2 is deleted: affected is 1, and id3 and
    ''' active remain.
    ''' </summary>
    <Fact>
    Public Sub DeletesOneAndSeveralIncompleteMandates()
        Dim m As Object = NewMandate("TDEL")
        Dim ics As Integer = NewIcs(m)
        Dim id1 As Integer = NewMdt(m, ics, "D1", "INCOMP=OK")
        Dim id2 As Integer = NewMdt(m, ics, "D2", "INCOMP=OK")
        Dim id3 As Integer = NewMdt(m, ics, "D1", "INCOMP=OK")
        Dim active As Integer = NewMdt(m, ics, "D2")
        m.MDT().Supp(id1.ToString())
        ' Every mandate of the search but the unchecked id3; only incomplete ones (status 3) go.
        ' The search's query is the one the list hands out.
        Dim query As String = Text.RegularExpressions.Regex.Match(m.MDT().List("1", "20"), "<nb_ref_rq><!\[CDATA\[(.*?)\]\]>").Groups(1).Value
        Dim affected As Long = 0
        m.MDT().DelMasse(Request("NB_REF=", "NB_REF_ALL=ALL", "NB_REF_RMV=µREF_" & id3 & "=" & id3, "NB_REF_RQ=" & query), affected)
        Assert.Equal(1L, affected)
        Assert.Equal("" & id3 & "," & active, Scalar("SELECT GROUP_CONCAT(IDMANDAT ORDER BY IDMANDAT) FROM MDTMASTER WHERE VPNAME = 'TDEL'"))
    End Sub

    <Fact>
    Public Sub ListsTheHistoryOfAMandate()
        Dim m As Object = NewMandate("THST")
        Dim id As Integer = NewMdt(m, NewIcs(m), "D1")
        Dim xml As String = m.MDT().Hst(id.ToString(), "1", "20")
        ' Created (13), automatic RUM numbered (18), PDF stored (17), newest first.
        Assert.Matches("<a>17</a>.*<a>18</a>.*<a>13</a>", xml)
        Assert.Contains("<benef_label><![CDATA[Debtor One]]></benef_label>", xml)
    End Sub

    ''' <summary>
    ''' An empty CALRUM replaces the "OK" that NewMdt sets by default, because extra pairs overwrite
    ''' keys, so REF=OLD stays the reference of both mandates. MdfMasse with initref=OLD and
    ''' newref=NEW must rename both: count comes back 2, and goAsync, passed in as True, must come
    ''' back False.
    ''' </summary>
    <Fact>
    Public Sub ModifiesMandatesInMass()
        Dim m As Object = NewMandate("TMASS")
        Dim ics As Integer = NewIcs(m)
        Dim id1 As Integer = NewMdt(m, ics, "D1", "CALRUM=", "REF=OLD", "INCOMP=OK")
        Dim id2 As Integer = NewMdt(m, ics, "D2", "CALRUM=", "REF=OLD", "INCOMP=OK")
        Dim goAsync As Boolean = True
        Dim count As Long = 0
        m.MDT().MdfMasse(Request("NB_REF=µREF_" & id1 & "=" & id1 & "µREF_" & id2 & "=" & id2, "NB_REF_RMV=NONE", "NB_REF_ALL=AUCUN", "NB_REF_RQ=",
                                 "initref=OLD", "newref=NEW"), goAsync, count, False)
        Assert.False(goAsync)
        Assert.Equal(2L, count)
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM MDTMASTER WHERE VPNAME = 'TMASS' AND REFERENCE = 'NEW'")))
    End Sub

    ''' <summary>
    ''' The fresh entity has only debtors D1 and D2. Page "2" with "1" item per page gives 2
    ''' elements over 2 pages, so the XML shows page 2 and holds only D2.
    ''' </summary>
    <Fact>
    Public Sub ListsThePickListsPageByPage()
        Dim m As Object = NewMandate("TPICK")
        Dim xml As String = m.MDT().LstSelectMenu("2", "1", "PAYEUR1", "form", "", Request())
        Assert.Contains("<numelmt>2</numelmt><maxpages>2</maxpages><currentpage>2</currentpage>", xml)
        Assert.Contains("id=""D2""", xml)
        Assert.DoesNotContain("id=""D1""", xml)
        Dim ics As Integer = NewIcs(m)
        ' "FR72" is the search text matched against the ICS label. VARNAME and VARVALUE pass the
        ' form's creditor field, and each item's id is the IDICS.
        xml = m.MDT().LstSelectMenu("1", "20", "ICS", "form", "FR72", Request("VARNAME=CREAN", "VARVALUE=TPICK"))
        Assert.Contains("<item id=""" & ics & """><label><![CDATA[FR72ZZZ123456]]></label></item>", xml)
    End Sub

    <Fact>
    Public Sub GetsTheStoredPdf()
        Dim m As Object = NewMandate("TPDF")
        Dim id As Integer = NewMdt(m, NewIcs(m), "D1")
        Dim size As Integer = 0
        Dim name As String = ""
        Dim pdf As Byte() = m.MDT().EditPdf(id.ToString(), size, name)
        Assert.Equal(pdf.Length, size)
        Assert.StartsWith("MANDAT_00CR", name)
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(pdf, 0, 4))
    End Sub

    ''' <summary>
    ''' Status is forced to 7 in SQL first. TraceRelance must then add exactly one history row with
    ''' action 20.
    ''' </summary>
    <Fact>
    Public Sub TracesAReminder()
        Dim m As Object = NewMandate("TREM")
        Dim id As Integer = NewMdt(m, NewIcs(m), "D1")
        Exec("UPDATE MDTMASTER SET STATUS = 7 WHERE IDMANDAT = " & id)
        m.MDT().TraceRelance(id.ToString())
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM MDTMASTERHST WHERE ID_ACTION = 20 AND IDMANDAT = " & id)))
    End Sub

    ''' <summary>
    ''' Suspended debits are looked up by IDMANDATORI (610), not by IDMANDAT (6101). Of the two VIR
    ''' rows only 61001, with STATUS 10, is expected; 61002 has STATUS 4. NewMandate's cleanup does
    ''' not cover CAT_TRANS_PAY, so the test deletes that row itself.
    ''' </summary>
    <Fact>
    Public Sub ListsSuspendedDebits()
        Dim m As Object = NewMandate("TSUS")
        Exec("DELETE FROM CAT_TRANS_PAY WHERE IDCAT = 61",
             "INSERT INTO CAT_TRANS_PAY (IDCAT, LIBELLE) VALUES (61, 'Direct debit')",
             "INSERT INTO MANDAT (IDMANDAT, IDMANDATORI, VPNAME) VALUES (6101, 610, 'TSUS')",
             "INSERT INTO VIR (IDTRSVIR, IDMANDAT, IDCAT, VIR_TYPE, STATUS, VPNAME, BANKEMET, BENEF_NAME, OP_DATE, REFERENCE, AMOUNT, CURRENCY_AMOUNT) VALUES " &
             "(61001, 6101, 61, 6, 10, 'TSUS', 'BANK1', 'D1', '2026-11-02', 'TRN-61', 120.5, 'EUR'), (61002, 6101, 61, 6, 4, 'TSUS', 'BANK1', 'D1', '2026-11-03', 'TRN-62', 1, 'EUR')")
        Dim xml As String = m.MDT().ListTrnSus("1", "20", "610")
        Assert.Contains("<numelmt>1</numelmt>", xml)
        Assert.Contains("<num>61001</num><label><![CDATA[Direct debit]]></label>", xml)
    End Sub

    ''' <summary>
    ''' The second ICS is created without USEDEFAULT, and its id is the entity's highest IDICS.
    ''' Deleting it through NB_REF must leave only ics1, so GROUP_CONCAT yields a single id,
    ''' compared as a Long.
    ''' </summary>
    <Fact>
    Public Sub ManagesCreditorIdentifiers()
        Dim m As Object = NewMandate("TICS")
        Dim ics1 As Integer = NewIcs(m)
        m.ICS().Create(Request("CREAN=TICS", "COUNTRY=FR", "KEY=19", "CODE=ZZZ", "ID=654321"))
        Dim ics2 As Integer = CInt(Scalar("SELECT MAX(IDICS) FROM ICS WHERE VPNAME = 'TICS'"))
        Assert.Contains("<numelmt>2</numelmt>", m.ICS().List("1", "20"))
        Assert.Contains("<KEY><![CDATA[19]]></KEY>", m.ICS().View("MOD", ics2.ToString(), Request()))

        ' A logo comes base64 with '*' for '+', and goes back as a file.
        Dim logo As Byte() = {137, 80, 78, 71, 13, 10, 26, 10, 251, 239}
        ' The base64 is sent with '*' in place of '+'. The file GetIcsLogo returns must hold the
        ' original array, which works only if the '*' is read back as '+'.
        m.ICS().Modif(Request("IDICS=" & ics1, "CREAN=TICS", "USEDEFAULT=1", "RPTLOGO=" & Convert.ToBase64String(logo).Replace("+", "*")))
        Dim file As String = m.ICS().GetIcsLogo(ics1.ToString())
        Assert.Equal(logo, IO.File.ReadAllBytes(file))

        m.ICS().Del(Request("NB_REF=µREF_" & ics2 & "=" & ics2, "NB_REF_ALL=AUCUN", "NB_REF_RMV=NONE"))
        Assert.Equal(CLng(ics1), CLng(Scalar("SELECT GROUP_CONCAT(IDICS) FROM ICS WHERE VPNAME = 'TICS'")))
    End Sub

    ''' <summary>
    ''' Two usages of one mandate: the usage list has one element that shows TRN-U2, while View for
    ''' the mandate lists both, TRN-U1 before TRN-U2.
    ''' </summary>
    <Fact>
    Public Sub ListsUsagesAndTheirHistory()
        Dim m As Object = NewMandate("TUSE")
        Dim id As Integer = NewMdt(m, NewIcs(m), "D1")
        Exec("INSERT INTO MDTEUTIL (IDMANDAT, REFTRN, DATEUTIL, DATECREA, SEQ, VPNAME, VUNAME) VALUES " &
             "(" & id & ", 'TRN-U1', '2026-12-01', '2026-12-01 09:00:00', '1', 'TUSE', 'TUSEU'), (" & id & ", 'TRN-U2', '2027-01-01', '2027-01-01 09:00:00', '2', 'TUSE', 'TUSEU')")
        Dim xml As String = m.USR().List("1", "20")
        Assert.Contains("<numelmt>1</numelmt>", xml)
        Assert.Contains("TRN-U2", xml)
        xml = m.USR().View("1", "20", id.ToString())
        Assert.Contains("<numelmt>2</numelmt>", xml)
        Assert.Matches("TRN-U1.*TRN-U2", xml)
    End Sub

    ''' <summary>
    ''' Request keys read &lt;right&gt;_&lt;entity&gt;_&lt;user&gt;=on. CREA_TBEN_TBENV grants
    ''' create to the new user TBENV. UMOD_TBEN_TBENU takes modify away from TBENU, which NewMandate
    ''' created with both rights, so TBENU lists crea 1 and mod 0.
    ''' </summary>
    <Fact>
    Public Sub ListsAndSavesUsersDebtorRights()
        Dim m As Object = NewMandate("TBEN")
        Exec("INSERT INTO UTILS (VUNAME, VPNAME, NOM_UTIL, PRENOM_UTIL) VALUES ('TBENV', 'TBEN', 'Viewer', 'Val')")
        m.THIRDPARTY().SetUsrCreaModBenef(Request("CREA_TBEN_TBENV=on", "UMOD_TBEN_TBENU=on"))
        Dim xml As String = m.THIRDPARTY().LstUsrCreaModBenef("1", "20", Request())
        Assert.Contains("<id>TBENU</id><desc><![CDATA[TBENU - Tester Ann]]></desc><vp><![CDATA[Entity TBEN]]></vp><crea>1</crea><mod>0</mod>", xml)
        Assert.Contains("<id>TBENV</id>", xml)
        Assert.Equal(1, CInt(Scalar("SELECT CREA FROM MDTEMODCREABENEF WHERE VUNAME = 'TBENV'")))
        ' An entity code with an underscore: the user name is what follows it.
        NewMandate("TB_N").THIRDPARTY().SetUsrCreaModBenef(Request("UCREA_TB_N_TB_NU=on"))
        ' UCREA clears the create right that NewMandate gave TB_NU, so CREA becomes 0.
        Assert.Equal(0, CInt(Scalar("SELECT CREA FROM MDTEMODCREABENEF WHERE VUNAME = 'TB_NU'")))
    End Sub

End Class
