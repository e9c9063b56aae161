Imports System.Collections.Generic
Imports System.Text.RegularExpressions

''' <summary>
''' The rules the jobs rest on: the per-user rights partition of 008, paging, and the date filters of
''' the signing counters (the T-SQL date branch, compared with what SQL Server gives).
''' </summary>
Public Class RulesTests

    ''' <summary>
    ''' The base constructor's sample rows come first; transfer 9 then gives every partition test a
    ''' row that only the "$AA$" entity may see.
    ''' </summary>
    Public Sub New()
        LoadSample()
        ' A transfer of a contract (4, ENT9) that neither user supervises
        Exec("INSERT INTO HST_TRF (HSTID,IDFICVFS,NUMREQINT,ACCES,MODETRF,TYPE,TYPE_PTC,VPNAME,VFNAME,VCNAME,DATETIME,PTCLIBRC,SECLIBRC) VALUES (9,109,'REQ9',0,0,0,4,'ENT9','SVCOUT','',NOW(),'','')")
    End Sub

    <Fact>
    Public Sub Partition_ListsShowOnlyTheContractsOfTheUsersRightsUnlessSuperAdministrator()
        Dim l_oUser1 As Object = Create("WEBMONITOR.ImplWMHST")
        Dim l_oUser2 As Object = Create("WEBMONITOR.ImplWMHST", "USER2")
        Dim l_oAA As Object = Create("WEBMONITOR.ImplWMHST", "USER2", "$AA$")
        ' USER1 sees transfers 1 and 2 but not 9; USER2 supervises none of them and gets 0.
        Assert.Contains("<numelmt>2</numelmt>", l_oUser1.ImplHstTransfert("", "1", "10", "", "", 0))
        Assert.Contains("<numelmt>0</numelmt>", l_oUser2.ImplHstTransfert("", "1", "10", "", "", 0))
        ' The "$AA$" entity reads transfer 9 of ENT9 although neither user has rights on contract
        ' 4.
        Assert.Contains("<HSTID>9</HSTID>", l_oAA.ImplHstTransfert(" AND HST_TRF.VPNAME = 'ENT9'", "1", "10", "", "", 0))
        ' For USER2 the file list has no lstfile element at all.
        Assert.DoesNotContain("<lstfile>", l_oUser2.ImplLstFile("", "1", "10", "0", "0", "", "", 0, 0))
        Assert.DoesNotContain("<col i=""3000""><![CDATA[9]]></col>", l_oUser1.ImplLstSession("0", "", "1", "10", ""))
        Assert.Contains("<col i=""3000""><![CDATA[9]]></col>", l_oAA.ImplLstSession("0", "", "1", "10", ""))
    End Sub

    <Fact>
    Public Sub Partition_AFileOutsideTheRightsIsRefusedAndNothingIsRetried()
        Dim l_oUser2 As Object = Create("WEBMONITOR.ImplWMHST", "USER2")
        ' Reading history, signatures or batches of a file outside the user's rights throws
        ' instead of returning empty output.
        Assert.Contains("YOU DO NOT HAVE ENOUGH RIGHT", Fails(Sub() l_oUser2.ImplHstSign("500")))
        Assert.Contains("YOU DO NOT HAVE ENOUGH RIGHT", Fails(Sub() l_oUser2.ImplHstCom("100")))
        Assert.Contains("YOU DO NOT HAVE ENOUGH RIGHT", Fails(Sub() l_oUser2.ImplPayHstRmStatusList("700", "30")))
        Assert.Contains("<STATUS>11018</STATUS>", Create("WEBMONITOR.ImplWMHST", "USER2", "$AA$").ImplHstSign("500"))

        ' Retrying outside the rights still returns 0, so the last line checks the table to prove
        ' nothing was retried.
        Assert.Equal(0, CInt(l_oUser2.ImplRetrySend("µHSTID=2")))
        Assert.Equal(0, CInt(Create("WEBMONITOR.ImplWMHST").ImplRetrySend("µHSTID=9")))
        ' Without the µ prefix no transfer is selected and the call returns 1.
        Assert.Equal(1, CInt(Create("WEBMONITOR.ImplWMHST").ImplRetrySend("HSTID=2")))
        ' The fourth Create argument clears the administrating privilege, which this retry refuses
        ' with its own message.
        Assert.Contains("YOU DO NOT HAVE ENOUGH PRIVILEGES.", Fails(Sub() Create("WEBMONITOR.ImplWMHST", "USER1", "ENT1", False).ImplRetrySend("µHSTID=2")))
        Assert.Empty(Values("SELECT HSTID FROM COMRELANCE WHERE HSTID IN (2,9)"))
    End Sub

    <Fact>
    Public Sub Partition_SelectAllGrantsTheListedContractsButTheUncheckedOnes()
        Dim o As Object = Create("WEBMONITOR.ImplWMSECURITY")
        ' The nb_ref_rq value of the listing is sent back unchanged so the save can rebuild the
        ' listed contracts.
        Dim l_strRq As String = Regex.Match(o.ImplLstContractAccess("", "USER2", "1", "10"), "<nb_ref_rq><!\[CDATA\[(.*?)\]\]>").Groups(1).Value
        ' Select-all grants 1, 2, 3 and 5 from REFLIST minus contract 2 removed through
        ' NB_REF_RMV, leaving 1, 3 and 5.
        o.ImplSetContractAccess("USER2", Request("WEBMONITOR", "NB_REF_ALL", "ALL", "NB_REF_RQ", l_strRq, "NB_REF_RMV", "µID=2", "REFLIST", "1,2,3,5"))
        Assert.Equal({"1", "3", "5"}, Values("SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME='USER2' ORDER BY WMREID"))
        ' A REFLIST that is not a plain list of ids is refused with a message naming REFLIST, and
        ' the next line shows the rights unchanged.
        Assert.Contains("REFLIST", Fails(Sub() o.ImplSetContractAccess("USER2", Request("WEBMONITOR", "NB_REF_ALL", "ALL", "NB_REF_RQ", l_strRq, "REFLIST", "1,2) OR (1=1"))))
        Assert.Equal({"1", "3", "5"}, Values("SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME='USER2' ORDER BY WMREID"))
    End Sub

    <Fact>
    Public Sub Paging_GivesTheRequestedPageAndItsNeighbours()
        ' Two currencies at one per page give two pages; page 2 holds only USD, with page 1 as the
        ' previous page.
        Dim r As String = Create("ADMIN.ImplCURRENCY").ImpList("", "1", "2")
        Assert.Contains("<pagination><pagesize>1</pagesize><numelmt>2</numelmt><maxpages>2</maxpages><currentpage>2</currentpage><prepage>1</prepage></pagination>", r)
        Assert.Contains("<lstcur><row><dev>USD</dev>", r)
        Assert.DoesNotContain("GBP", r)

        Dim o As Object = Create("WEBMONITOR.ImplWMHST")
        ' Page 1 of size 1 holds transfer 2 and points to page 2, which holds transfer 1.
        Assert.Matches("<nextpage>2</nextpage>.*<hstlist><row>.*<HSTID>2</HSTID>.*</row></hstlist>$", o.ImplHstTransfert("", "1", "1", "", "", 0))
        Assert.Matches("<hstlist><row>.*<HSTID>1</HSTID>.*</row></hstlist>$", o.ImplHstTransfert("", "2", "1", "", "", 0))

        ' USER1 has four listable contracts (1, 2, 3, 5), so page 2 at three per page holds one,
        ' and its reflist is just 2.
        Dim l_strPage As String = Create("WEBMONITOR.ImplWMSECURITY").ImplLstContractAccess("", "USER1", "2", "3")
        Assert.Contains("<reflist>2</reflist>", l_strPage)
    End Sub

    ' The ISO 8601 year and week of a day, as yyyyww: those of its week's Thursday
    Private Shared Function IsoWeek(ByVal p_d As Date) As Integer
        ' (DayOfWeek + 6) Mod 7 counts Monday as 0 and Sunday as 6, so adding 3 minus it lands on
        ' the Thursday of the same ISO week.
        Dim l_dThursday As Date = p_d.Date.AddDays(3 - ((CInt(p_d.DayOfWeek) + 6) Mod 7))
        ' The Thursday's year is the ISO year and its day of year gives the week: 2021-01-01, a
        ' Friday, moves to 2020-12-31, day 366, giving 365 \ 7 + 1 = 53, so 202053.
        Return l_dThursday.Year * 100 + (l_dThursday.DayOfYear - 1) \ 7 + 1
    End Function

    <Fact>
    Public Sub DateFilters_CountAndListTheSignaturesAsSqlServerDoes()
        ' The offsets sit around the cutoffs: 0 and 1 for today and yesterday, 6, 7 and 8 around
        ' the 7-day limit, 13 and 15 around 14, and 21 in an older week.
        Dim l_aOffsets() As Integer = {0, 1, 2, 6, 7, 8, 13, 15, 21}
        Dim l_dToday As Date = Date.Today
        ' Earlier USER3 rows and test files are removed first, so the counts depend only on the
        ' rows inserted below.
        Exec("DELETE FROM WMSTATUS_S_TFI WHERE STATUS_VUNAME='USER3'")
        Exec("DELETE FROM WMFILEDE WHERE REFTFI BETWEEN 9000 AND 9099")
        Exec("DELETE FROM WMFILE WHERE REFTFI BETWEEN 9000 AND 9099")
        Exec("DELETE FROM WMRIGHTUSER WHERE VUNAME='USER3'")
        ' USER3 supervises only contract 2, to which the inserted ENT1/SVCOUT files belong.
        Exec("INSERT INTO WMRIGHTUSER (VUNAME,WMREID) VALUES ('USER3',2)")
        For Each l_iDays As Integer In l_aOffsets
            For Each l_strTable As String In {"WMFILE", "WMFILEDE"}
                ' REFTFI and IDFIC both get 9000 plus the offset, so each day has one file in both
                ' tables.
                Exec("INSERT INTO " & l_strTable & " (REFTFI,IDFIC,VPNAME,TYPEPTC,VXNAME,VCNAME,CONTRACTMODE,SENS,AMOUNT,DEVREF,NBR_TRANS) VALUES (?,?,'ENT1',4,'SVCOUT','',0,0,10,'EUR',1)", 9000 + l_iDays, 9000 + l_iDays)
            Next
            ' 11018 and 11033: two signature statuses of the same day and file; 11030 is no signature
            Exec("INSERT INTO WMSTATUS_S_TFI (REF_TFI,STATUS,STATUS_DATE,STATUS_VUNAME) VALUES (?,11018,?,'USER3'),(?,11033,?,'USER3'),(?,11030,?,'USER3')",
                 9000 + l_iDays, l_dToday.AddDays(-l_iDays).AddHours(9), 9000 + l_iDays, l_dToday.AddDays(-l_iDays).AddHours(9), 9000 + l_iDays, l_dToday.AddDays(-l_iDays).AddHours(9))
        Next
        Dim o As Object = Create("WEBMONITOR.ImplWMHST", "USER3")

        ' Expected: the day of a status (SQL Server drops the time through float), weeks by ISO year and week
        Dim fnRefs = Function(p_fnKeep As Func(Of Date, Boolean)) As String()
                         ' fnRefs gives the expected file refs, in offset order, whose signing day
                         ' passes the predicate.
                         Dim l_lst As New List(Of String)
                         For Each l_iDays As Integer In l_aOffsets
                             If p_fnKeep(l_dToday.AddDays(-l_iDays)) Then l_lst.Add((9000 + l_iDays).ToString())
                         Next
                         Return l_lst.ToArray()
                     End Function
        Dim fnListed = Function(p_strXml As String) As String()
                           Dim l_lst As New List(Of String)
                           ' Refs are read from either tag name, kept once each and sorted; all
                           ' are four digits, so text order equals number order.
                           For Each m As Match In Regex.Matches(p_strXml, "<(?:ref|REFTFI)>(\d+)</")
                               If Not l_lst.Contains(m.Groups(1).Value) Then l_lst.Add(m.Groups(1).Value)
                           Next
                           l_lst.Sort()
                           Return l_lst.ToArray()
                       End Function

        ' Only file 9000 is signed today: two signature statuses at amount 10 each give 2;20.
        Assert.Equal("2;20", o.ImplHstSignByUsr("-1"))
        Assert.Equal(fnRefs(Function(d) d = l_dToday), fnListed(o.ImplHstSignByUsr("0")))
        Assert.Equal(fnRefs(Function(d) d = l_dToday.AddDays(-1)), fnListed(o.ImplHstSignByUsr("1")))
        ' Seven days back includes day -7, so offsets 0, 1, 2, 6 and 7 are expected but not 8.
        Assert.Equal(fnRefs(Function(d) d >= l_dToday.AddDays(-7)), fnListed(o.ImplHstSignByUsr("7")))
        Assert.Equal(fnRefs(Function(d) d >= l_dToday.AddDays(-14)), fnListed(o.ImplHstSignByUsr("14")))

        ' "*": the days of this week from Monday (1) to Sunday (7), then weeks 1 to 3
        Dim l_iDow As Integer = (CInt(l_dToday.DayOfWeek) + 6) Mod 7 + 1
        ' The expected list starts with today and goes back to Monday, then the three weeks
        ' before; each file counts twice. On a Wednesday: 2, 2, 2, then 6 (offsets 6, 7, 8), 4
        ' (13, 15), 2 (21).
        Dim l_lstCounts As New List(Of String)
        For i As Integer = 0 To l_iDow - 1
            l_lstCounts.Add((2 * fnRefs(Function(d) d = l_dToday.AddDays(-i)).Length).ToString())
        Next
        For i As Integer = 1 To 3
            Dim l_dWeek As Date = l_dToday.AddDays(-7 * i)
            l_lstCounts.Add((2 * fnRefs(Function(d) IsoWeek(d) = IsoWeek(l_dWeek)).Length).ToString())
        Next
        Dim r As String = o.ImplHstSignByUsr("*")
        ' dow carries today's day number, Monday being 1.
        Assert.StartsWith("<hstsignusr dow=""" & l_iDow & """>", r)
        Dim l_lstGot As New List(Of String)
        For Each m As Match In Regex.Matches(r, "<cn i=""\d+"">(\d+)</cn>")
            l_lstGot.Add(m.Groups(1).Value)
        Next
        Assert.Equal(l_lstCounts, l_lstGot)

        ' "d-n": entry n of "*": a day below d, then weeks 1 to 3
        Dim l_dWeek2 As Date = l_dToday.AddDays(-14)
        ' n is the index in the "*" list: below d it is that many days back, d + k - 1 is week k.
        ' On a Wednesday, "3-4" gives week 2 (files 9013 and 9015) and "3-2" gives Monday (file
        ' 9002).
        Assert.Equal(fnRefs(Function(d) IsoWeek(d) = IsoWeek(l_dWeek2)),
                     fnListed(o.ImplHstSignByUsr(l_iDow & "-" & (l_iDow + 1))))
        Assert.Equal(fnRefs(Function(d) d = l_dToday.AddDays(-(l_iDow - 1))), fnListed(o.ImplHstSignByUsr(l_iDow & "-" & (l_iDow - 1))))
        ' A day number of 8 lies outside 1 to 7 and is refused.
        Assert.Contains("Period unknown.", Fails(Sub() o.ImplHstSignByUsr("8-0")))
    End Sub

End Class
