''' <summary>The rules the mandate jobs rest on: RUM, status from the life cycle, keys, access.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Reads the stored reference of one mandate so that each test can compare it with the expected
    ''' value. The id is concatenated straight into the SQL, and a missing row makes ToString fail
    ''' on the null result.
    ''' </summary>
    Private Shared Function Reference(ByVal p_iId As Integer) As String
        Return Scalar("SELECT REFERENCE FROM MDTMASTER WHERE IDMANDAT = " & p_iId).ToString()
    End Function

    <Fact>
    Public Sub AutomaticRumIsTheSameFromCreationAndFromTheMassChange()
        ' The expected value is the literal prefix, then the month taken at test time, then the
        ' entity name, then the mandate id. For the one-off B2B mandate, the text before the
        ' hyphen in CNTNUMID takes the place of the entity name.
        Dim m As Object = NewMandate("RRUM")
        Dim ics As Integer = NewIcs(m)
        Dim yymm As String = DateTime.Now.ToString("yyMM")
        Dim core As Integer = NewMdt(m, ics, "D1", "INCOMP=OK")
        Dim b2bOneOff As Integer = NewMdt(m, ics, "D2", "INCOMP=OK", "SCHEMA=1", "TYPERECUR=0", "CNTNUMID=CONTRACT-42")
        Assert.Equal("00CR" & yymm & "RRUM" & core, Reference(core))
        Assert.Equal("00BP" & yymm & "CONTRACT" & b2bOneOff, Reference(b2bOneOff))

        ' Every reference of the entity is overwritten first, so the later assertions can pass
        ' only if the mass change rebuilt them.
        Exec("UPDATE MDTMASTER SET REFERENCE = 'X' WHERE VPNAME = 'RRUM'")
        Dim goAsync As Boolean = False
        Dim count As Long = 0
        ' NB_REF_RQ lists both ids, separated by a comma. The count assertion expects one change
        ' reported for each of them.
        m.MDT().MdfMasse(Request("NB_REF=", "NB_REF_RMV=NONE", "NB_REF_ALL=ALL", "NB_REF_RQ=" & core & "," & b2bOneOff, "CHECKREFAUTO=OK"), goAsync, count, False)
        Assert.Equal(2L, count)
        Assert.Equal("00CR" & yymm & "RRUM" & core, Reference(core))
        Assert.Equal("00BP" & yymm & "CONTRACT" & b2bOneOff, Reference(b2bOneOff))
    End Sub

    <Fact>
    Public Sub CustomRumFollowsTheEntityComposition()
        Dim m As Object = NewMandate("RRUMC")
        ' DATA carries the composition as an ampersand-joined list that CreaRum stores for the
        ' entity. Mandates created afterwards use it.
        m.PARAMETERS().CreaRum(Request("CREANRUM=RRUMC", "comptype=1",
            "DATA=listselected=1,2,3,5&FIELD1NEW=AB&FIELD1MIGR=MI&FIELD2CORE=C&FIELD2B2B=B&FIELD3REC=R&FIELD3PONC=P&FIELD5POSBEG=1&FIELD5POSEND=2"))
        Dim id As Integer = NewMdt(m, NewIcs(m), "D2")
        ' Only the start of the reference is asserted. The remainder is left unchecked.
        Assert.StartsWith("ABCRD2", Reference(id))
    End Sub

    <Fact>
    Public Sub StatusComesFromTheLifeCycle()
        Dim m As Object = NewMandate("RCYC")
        ' The order of these steps matters: each CreaCycle changes the status that later creations
        ' get, and the ICS cycle is added only after the entity cycle.
        Dim ics As Integer = NewIcs(m)
        ' No life cycle: a user with the validating privilege creates active mandates (1).
        Assert.Equal(1, CInt(Scalar("SELECT STATUS FROM MDTMASTER WHERE IDMANDAT = " & NewMdt(m, ics, "D1"))))
        ' The entity's cycle: every new mandate is to be activated (0).
        m.PARAMETERS().CreaCycle(Request("ACTIV_ZONE=1", "ACTIV_SCHEMA=2", "ACTIV_SRC=2", "ACTIV_MODE=2", "ACTIV_TYPE=2"))
        Assert.Equal(0, CInt(Scalar("SELECT STATUS FROM MDTMASTER WHERE IDMANDAT = " & NewMdt(m, ics, "D1"))))
        ' The ICS's own cycle wins: B2B mandates go to e-signature (6), core ones do not.
        m.PARAMETERS().CreaCycle(Request("ICS=" & ics, "ACTIV_ZONE=1", "ACTIV_SCHEMA=2", "ACTIV_SRC=2", "ACTIV_MODE=2", "ACTIV_TYPE=2",
                                         "SIGN_ZONE=1", "SIGN_SCHEMA=1", "SIGN_SRC=2", "SIGN_MODE=2", "SIGN_TYPE=2"))
        ' SCHEMA=1 and SCHEMA=0 differ only in the schema, so the two assertions isolate the
        ' effect of the SIGN_ settings in the ICS cycle.
        Assert.Equal(6, CInt(Scalar("SELECT STATUS FROM MDTMASTER WHERE IDMANDAT = " & NewMdt(m, ics, "D1", "SCHEMA=1"))))
        Assert.Equal(0, CInt(Scalar("SELECT STATUS FROM MDTMASTER WHERE IDMANDAT = " & NewMdt(m, ics, "D1", "SCHEMA=0"))))
        ' An incomplete mandate stays incomplete (3).
        Assert.Equal(3, CInt(Scalar("SELECT STATUS FROM MDTMASTER WHERE IDMANDAT = " & NewMdt(m, ics, "D1", "INCOMP=OK"))))
    End Sub

    <Fact>
    Public Sub IcsKeysAreIso7064Mod97AndFrenchTerritoriesTakeFrenchIbanRules()
        Dim mdt As Object = NewMandate("RKEY").MDT()
        ' The same account is keyed under FR and GP. The key from FR must also validate under GP.
        Dim l_strKey As String = mdt.GetIBANKeyAccount("30006000011234567890189", "FR", "")
        Assert.Equal(l_strKey, mdt.GetIBANKeyAccount("30006000011234567890189", "GP", ""))
        Assert.True(mdt.IsValidIBANAccount("30006000011234567890189", "GP", "", l_strKey))
        ' The three ICS cases show that the key is unaffected by the digits after the country code
        ' and by the three letters that follow. Changing the final digit changes it.
        Assert.Equal("72", mdt.GetIcsKey("FR72ZZZ123456"))
        Assert.Equal("72", mdt.GetIcsKey("FR00ABC123456"))
        Assert.NotEqual("72", mdt.GetIcsKey("FR72ZZZ123457"))
    End Sub

    <Fact>
    Public Sub ListsWaitForASearchWhenTheEntitySaysSo()
        Dim m As Object = NewMandate("RVIEW")
        NewMdt(m, NewIcs(m), "D1")
        ' The delete runs before the insert, so a rerun leaves a single option row. ONLYSEARCH=1
        ' is the setting under test.
        Exec("DELETE FROM OPTVIEWLIST WHERE VPNAME = 'RVIEW'", "INSERT INTO OPTVIEWLIST (SERVICE, LIST, DIRTYREAD, ONLYSEARCH, VPNAME) VALUES ('MANDATFR', 1, 0, 1, 'RVIEW')")
        ' With an empty second argument, the list returns no rows. With "20", the same mandate is
        ' counted.
        Dim xml As String = m.MDT().List("1", "")
        Assert.Contains("<numelmt>0</numelmt>", xml)
        Assert.DoesNotContain("<row>", xml)
        Assert.Contains("<numelmt>1</numelmt>", m.MDT().List("1", "20"))
    End Sub

    <Fact>
    Public Sub AnEntityUnderAMasterMandateIsRefused()
        Dim m As Object = NewMandate("RACC")
        ' A MANDAT row with a null IDMANDATORI is enough to make both calls below throw the access
        ' error.
        Exec("INSERT INTO MANDAT (IDMANDAT, IDMANDATORI, VPNAME) VALUES (1, NULL, 'RACC')")
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() m.MDT().List("1", "20"))
        Assert.Contains("IDS_MDTEMASTER_ACCESS_ERROR", ex.Message)
        ex = Assert.ThrowsAny(Of Exception)(Sub() m.ICS().Create(Request("CREAN=RACC", "COUNTRY=FR", "KEY=72", "CODE=ZZZ", "ID=1")))
        Assert.Contains("IDS_MDTEMASTER_ACCESS_ERROR", ex.Message)
        ' The count shows that the refused ICS creation wrote nothing.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM ICS WHERE VPNAME = 'RACC'")))
    End Sub

    <Fact>
    Public Sub AMissingFieldIsReportedAndNothingIsWritten()
        Dim m As Object = NewMandate("RMISS")
        ' An empty request makes the menu call throw error 61023.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() m.MDT().LstSelectMenu("1", "20", "ICS", "form", "", Request()))
        Assert.Contains("[61023]", ex.Message)
        ' OPACH alone is not enough for SaveOptPdf. The count that follows shows that no row was
        ' stored.
        ex = Assert.ThrowsAny(Of Exception)(Sub() m.PARAMETERS().SaveOptPdf(Request("OPACH=1")))
        Assert.Contains("[30025]", ex.Message)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM MDTOPTPDF WHERE VPNAME = 'RMISS'")))
    End Sub

End Class
