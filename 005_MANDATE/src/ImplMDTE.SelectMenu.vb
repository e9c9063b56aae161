' Builds an XML fragment listing one page of choices for a selection menu, where the menu type
' string picks both the query and the shape of each item. ImplLstSelectMenu opens the connection
' and checks access, then calls m_GetSelectSql to fill a count query, a data query and a client
' function name for that type. The count query goes to GetPagination, whose output is written
' ahead of the <select> element. The data query is cut to the requested page by LimitSql before it
' runs, and each row becomes an <item> built by the branch matching the same type string. Both
' methods report failures through RaiseComException with their own bracketed code, and the shared
' WriteStackTrace flag makes only the first report carry a stack trace.
Imports System.Text
Imports ADODB
Imports System.Web
Imports Sage.Eb.Pdf.Form

Partial Public Class ImplMDTE
    Inherits BASE


    ''' <summary>
    ''' Returns the pagination text followed by one &lt;select&gt; element for the page named by
    ''' p_strCurrentPage and p_strPageSize. p_objValues supplies the optional VARNAME, VARVALUE, GRP
    ''' and benef entries, which are echoed back and also steer m_GetSelectSql. The type strings
    ''' tested here must stay identical to those in m_GetSelectSql, because the columns read for
    ''' each row are the ones that method selects.
    ''' </summary>
    Public Function ImplLstSelectMenu(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strTypeMenu As String, ByVal p_strOpenerFormName As String, ByVal p_strWord As String, ByRef p_objValues As REQUESTDATA) As String
        Dim objCnx As New ADODB.Connection
        Dim objCmd As New ADODB.Command
        Dim objRs As ADODB.Recordset = Nothing
        ' The capacity is only a starting size; the builder grows past 8192 characters for large
        ' pages.
        Dim p_strTmp As New StringBuilder("", 8192)
        Dim strSQL As New StringBuilder("", 1024)
        Dim strSQLCount As New StringBuilder("", 1024)
        Dim strFunc As String = ""
        ' The default empty result is what callers get if the Catch path ends without an exception
        ' escaping.
        ImplLstSelectMenu = ""

        Try
            InitCommand(objCmd, True)
            ' Setting the cursor location on the connection before Open makes recordsets opened
            ' through it use client-side cursors.
            objCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' -1 is ADO's unspecified connect option, so the open is synchronous.
            objCnx.Open(Dsn_Fi, "", "", -1)

            InitConnection(objCnx)

            ' The command must be attached here because IsMdtAccess and GetPagination both receive
            ' objCmd and use it against this connection.
            objCmd.ActiveConnection = objCnx
            'check bank access
            If Not IsMdtAccess(Entity_Name, objCmd, "MASTERMDTE") Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If
            'end check bank access

            Call m_GetSelectSql(p_strTypeMenu, strSQLCount, strSQL, strFunc, p_strWord, p_objValues)
            ' Pagination runs on the unlimited count query before the data query executes. Its
            ' text therefore comes first in the result, ahead of <select>.
            p_strTmp.Append(GetPagination(p_strCurrentPage, p_strPageSize, strSQLCount.ToString(), objCmd, ""))

            ' Only the data query is limited to one page. The count query keeps the same filters
            ' without a limit, so the total covers every matching row.
            objCmd.CommandText = LimitSql(strSQL.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)
            ' The SQL text already lives in CommandText, so the builder is emptied.
            strSQL.Remove(0, strSQL.Length)
            objRs = objCmd.Execute()

            p_strTmp.Append("<select>")
            p_strTmp.Append("<func>")
            ' strFunc is appended without encoding; m_GetSelectSql only ever assigns it fixed
            ' literals such as "IcsChange()" or "".
            p_strTmp.Append(strFunc)
            p_strTmp.Append("</func>")
            p_strTmp.Append("<type>")
            ' If(…, "") turns a Nothing argument into an empty element instead of passing Nothing
            ' to XmlEncode.
            p_strTmp.Append(XmlEncode(If(p_strTypeMenu, "")))
            p_strTmp.Append("</type>")
            p_strTmp.Append("<openerformname>")
            p_strTmp.Append(XmlEncode(If(p_strOpenerFormName, "")))
            p_strTmp.Append("</openerformname>")
            p_strTmp.Append("<word><![CDATA[")
            ' The search word is echoed back in CDATA, and m_CDataText splits any "]]>" in it so
            ' the section cannot close early.
            p_strTmp.Append(m_CDataText(p_strWord))
            p_strTmp.Append("]]></word>")

            ' Each request value is echoed only when present; an absent key yields no element at
            ' all rather than an empty one.
            If p_objValues.Item("VARNAME") IsNot Nothing Then
                p_strTmp.Append("<varname><![CDATA[")
                p_strTmp.Append(m_CDataText(p_objValues.Item("VARNAME").ToString))
                p_strTmp.Append("]]></varname>")
            End If
            If p_objValues.Item("VARVALUE") IsNot Nothing Then
                p_strTmp.Append("<varvalue><![CDATA[")
                p_strTmp.Append(m_CDataText(p_objValues.Item("VARVALUE").ToString))
                p_strTmp.Append("]]></varvalue>")
            End If
            If p_objValues.Item("GRP") IsNot Nothing Then
                p_strTmp.Append("<grp><![CDATA[")
                p_strTmp.Append(m_CDataText(p_objValues.Item("GRP").ToString))
                p_strTmp.Append("]]></grp>")
            End If


            If p_objValues.Item("benef") IsNot Nothing Then
                p_strTmp.Append("<benef><![CDATA[")
                p_strTmp.Append(m_CDataText(p_objValues.Item("benef").ToString))
                p_strTmp.Append("]]></benef>")
            End If

            ' Each row is appended in the order given by the ORDER BY of the data query.
            If Not objRs.EOF Then
                While Not objRs.EOF
                    ' String.Compare here is exact and case-sensitive, so "crean" matches no
                    ' branch and the row produces no item, though MoveNext still runs.
                    If String.Compare(p_strTypeMenu, "CREAN") = 0 Then
                        p_strTmp.Append("<item id=""")
                        ' Append(Object) calls ToString on the field value, so a DBNull field
                        ' appends as empty text.
                        p_strTmp.Append(objRs.Fields("VPNAME").Value)
                        p_strTmp.Append(""">")

                        'Ajout - ANOMALIE 74
                        p_strTmp.Append("<label><![CDATA[")
                        p_strTmp.Append(objRs.Fields("NOM").Value)
                        p_strTmp.Append("]]></label>")

                        'ajout adresse
                        p_strTmp.Append("<adr1><![CDATA[")
                        p_strTmp.Append(objRs.Fields("ADRESSE1").Value)
                        p_strTmp.Append("]]></adr1>")
                        p_strTmp.Append("<adr2><![CDATA[")
                        p_strTmp.Append(objRs.Fields("ADRESSE2").Value)
                        p_strTmp.Append("]]></adr2>")
                        p_strTmp.Append("<adr3><![CDATA[")
                        p_strTmp.Append(objRs.Fields("ADRESSE3").Value)
                        p_strTmp.Append("]]></adr3>")
                        p_strTmp.Append("<cpt>")
                        p_strTmp.Append(objRs.Fields("CODE_POSTAL").Value)
                        p_strTmp.Append("</cpt>")
                        p_strTmp.Append("<city><![CDATA[")
                        p_strTmp.Append(objRs.Fields("VILLE").Value)
                        p_strTmp.Append("]]></city>")
                        p_strTmp.Append("<cnt>")
                        ' Trim drops surrounding spaces from the country code; DBNull.ToString is
                        ' empty, so a null column gives an empty <cnt>.
                        p_strTmp.Append(objRs.Fields("CODEPAYS").Value.ToString.Trim)
                        p_strTmp.Append("</cnt>")

                        p_strTmp.Append("<nne>")
                        p_strTmp.Append(objRs.Fields("ID_ENTREPRISE_OTHE").Value.ToString.Trim)
                        p_strTmp.Append("</nne>")

                        p_strTmp.Append("</item>")
                        'Fin ajout
                    ElseIf String.Compare(p_strTypeMenu, "CREANRUM") = 0 Then
                        p_strTmp.Append("<item id=""")
                        ' Unlike the CREAN branch, this one trims the id before writing it.
                        p_strTmp.Append(objRs.Fields("VPNAME").Value.ToString.Trim)
                        p_strTmp.Append("""><label><![CDATA[")
                        p_strTmp.Append(objRs.Fields("NOM").Value)
                        p_strTmp.Append("]]></label></item>")
                    ElseIf String.Compare(p_strTypeMenu, "ICS") = 0 Then
                        p_strTmp.Append("<item id=""")
                        p_strTmp.Append(objRs.Fields("IDICS").Value)
                        p_strTmp.Append(""">")
                        p_strTmp.Append("<label><![CDATA[")
                        ' The label joins COUNTRY, KEYCTRL, CODE and IDCREAN with no separator.
                        ' That order and those widths (2, 2, 3 and up to 28 characters) are how
                        ' the ICS search in m_GetSelectSql slices a typed word back into the four
                        ' columns.
                        p_strTmp.Append(objRs.Fields("COUNTRY").Value)
                        p_strTmp.Append(objRs.Fields("KEYCTRL").Value)
                        p_strTmp.Append(objRs.Fields("CODE").Value)
                        p_strTmp.Append(objRs.Fields("IDCREAN").Value)
                        p_strTmp.Append("]]></label>")
                        p_strTmp.Append("</item>")
                    ElseIf (String.Compare(p_strTypeMenu, "PAYEUR1") = 0) OrElse (String.Compare(p_strTypeMenu, "PAYEUR2_BIS") = 0) Then
                        ' bn is always "1" for both payer types. The id is XmlEncoded because it
                        ' sits inside a quoted attribute, while the label below goes into CDATA.
                        p_strTmp.Append("<item bn=""1"" id=""")
                        p_strTmp.Append(XmlEncode(objRs.Fields("BENEF_NAME").Value.ToString))
                        p_strTmp.Append(""">")
                        p_strTmp.Append("<label><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_NAME").Value)
                        p_strTmp.Append(" - ")
                        p_strTmp.Append(objRs.Fields("BENEF_LABEL").Value)
                        p_strTmp.Append("]]></label>")

                        ' Bank and identity fields are grouped under FormatToolTipPay. Address,
                        ' post code and email follow outside that group but inside the same item.
                        p_strTmp.Append("<FormatToolTipPay>")
                        p_strTmp.Append("<benef_country><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_COUNTRY").Value.ToString)
                        p_strTmp.Append("]]></benef_country>")

                        p_strTmp.Append("<benef_bank_name><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_BANK_NAME").Value.ToString)
                        p_strTmp.Append("]]></benef_bank_name>")

                        p_strTmp.Append("<benef_bank_country><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_BANK_COUNTRY").Value.ToString)
                        p_strTmp.Append("]]></benef_bank_country>")

                        p_strTmp.Append("<benef_bic_code><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_BIC_CODE").Value.ToString)
                        p_strTmp.Append("]]></benef_bic_code>")

                        p_strTmp.Append("<benef_bic_code1><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_BIC_CODE1").Value.ToString)
                        p_strTmp.Append("]]></benef_bic_code1>")

                        p_strTmp.Append("<benef_rib_type>")
                        p_strTmp.Append(objRs.Fields("BENEF_RIB_TYPE").Value.ToString)
                        p_strTmp.Append("</benef_rib_type>")

                        p_strTmp.Append("<benef_town><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_TOWN").Value.ToString)
                        p_strTmp.Append("]]></benef_town>")

                        p_strTmp.Append("<benef_bank_town><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_BANK_TOWN").Value.ToString)
                        p_strTmp.Append("]]></benef_bank_town>")

                        p_strTmp.Append("<benef_label><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_LABEL").Value.ToString)
                        p_strTmp.Append("]]></benef_label>")

                        p_strTmp.Append("<benef_rib><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_RIB").Value.ToString)
                        p_strTmp.Append("]]></benef_rib>")

                        p_strTmp.Append("</FormatToolTipPay>")

                        p_strTmp.Append("<benef_address><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_ADDRESS").Value.ToString)
                        p_strTmp.Append("]]></benef_address>")
                        p_strTmp.Append("<benef_post_code>")
                        p_strTmp.Append(objRs.Fields("BENEF_POST_CODE").Value.ToString)
                        p_strTmp.Append("</benef_post_code>")

                        p_strTmp.Append("<benef_email><![CDATA[")
                        p_strTmp.Append(objRs.Fields("BENEF_EMAIL").Value.ToString)
                        p_strTmp.Append("]]></benef_email>")
                        p_strTmp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "PAYEUR2") = 0 Then
                        ' For PAYEUR2 the group label itself serves as the id, since the query
                        ' selects only LIBELLE.
                        p_strTmp.Append("<item id=""")
                        p_strTmp.Append(XmlEncode(objRs.Fields("LIBELLE").Value.ToString))
                        p_strTmp.Append(""">")
                        p_strTmp.Append("<label><![CDATA[")
                        p_strTmp.Append(objRs.Fields("LIBELLE").Value)
                        p_strTmp.Append("]]></label>")
                        p_strTmp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "GRPMDTE") = 0 Then
                        ' GRPMDTE items use IDGRP as the id and LIBELLE as the visible label.
                        p_strTmp.Append("<item id=""")
                        p_strTmp.Append(XmlEncode(objRs.Fields("IDGRP").Value.ToString))
                        p_strTmp.Append(""">")
                        p_strTmp.Append("<label><![CDATA[")
                        p_strTmp.Append(objRs.Fields("LIBELLE").Value)
                        p_strTmp.Append("]]></label>")
                        p_strTmp.Append("</item>")
                    End If
                    ' MoveNext has to be the last step of the loop body; every branch reads fields
                    ' of the current row first.
                    objRs.MoveNext()
                End While
            End If

            ' The closing tag is written even when the recordset was empty, so an empty page is
            ' still a well-formed <select> with its header elements.
            p_strTmp.Append("</select>")

            ' On success the resources are released here in order: recordset, command, then
            ' connection. The Catch path uses FreeDbContext instead.
            objRs.Close()
            objRs = Nothing
            objCmd = Nothing
            objCnx.Close()
            objCnx = Nothing

            ' The result is assigned only after the whole document is built, so a failure partway
            ' never returns partial XML.
            ImplLstSelectMenu = p_strTmp.ToString

            ' Exit Function leaves before the Catch, but the Finally block still runs.
            Exit Function
        Catch ex As Exception
            ' FreeDbContext receives whatever was created before the failure; objRs is still
            ' Nothing if the failure came before Execute.
            FreeDbContext(objRs, objCmd, objCnx, 0)
            ' WriteStackTrace is shared state, and it is set before raising. Suppose
            ' m_GetSelectSql has already raised a 61024 error with its trace and that exception
            ' reaches here. This block then adds only "[61023]" plus that message, so one trace
            ' appears in the final text instead of two.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[61023]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[61023]" + ex.Message)
            End If
        Finally
            ' The Finally block runs on both the success and the failure path and drops the local
            ' builders.
            strSQL = Nothing
            strSQLCount = Nothing
            strFunc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Makes text safe to place inside an existing CDATA section. Nothing becomes "". For example,
    ''' "a]]&gt;b" becomes "a]]]]&gt;&lt;![CDATA[&gt;b", which closes the section after "a]]" and
    ''' opens a new one before "&gt;b", so a parser reads back "a]]&gt;b".
    ''' </summary>
    Private Shared Function m_CDataText(ByVal p_strValue As String) As String
        If p_strValue Is Nothing Then
            Return ""
        End If
        Return p_strValue.Replace("]]>", "]]]]><![CDATA[>")
    End Function

    ''' <summary>
    ''' Appends to the three output builders and sets p_strFunc for the given menu type; the
    ''' builders are not cleared, so the caller must pass empty ones. An unrecognised type leaves
    ''' all outputs untouched. Free-text searches are prefix matches: single quotes are doubled, "%"
    ''' is added, and both sides go through {fn UCASE}. For example, "o'b" becomes like {fn
    ''' UCASE(N'o''b%')} and matches names starting with "O'B" in any case.
    ''' </summary>
    Private Sub m_GetSelectSql(ByVal p_strTypeMenu As String, ByRef p_strSQLCount As System.Text.StringBuilder, ByRef p_strSQL As System.Text.StringBuilder, ByRef p_strFunc As String, ByVal p_strWord As String, ByRef p_objValues As REQUESTDATA)
        Dim strWhere As New StringBuilder("", 512)
        Dim strWhereBank As New StringBuilder("", 1024)
        Dim strWhereBank2 As New StringBuilder("", 1024)
        Dim strCtrl As String = Nothing
        Try

            ' Each fragment in strWhere and strWhereBank starts with " AND". That lets fragments
            ' be appended after the fixed TYPE_PARTENAIRE predicate in any combination.
            If String.Compare(p_strTypeMenu, "CREAN") = 0 Then
                If Not String.IsNullOrEmpty(p_strWord) Then
                    strWhere.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE(N'")
                    strWhere.Append(p_strWord.Replace("'", "''"))
                    strWhere.Append("%')}")
                End If

                ' With type 2, the list is the entity plus the entities whose ATTACH_ENTITY names
                ' it. Otherwise it is the entity, the entities sharing its ATTACH_ENTITY, and the
                ' entity it is attached to.
                If Entity_Type = 2 Then
                    strWhereBank.Append(" AND (ENTITE.VPNAME = '")
                    strWhereBank.Append(Entity_Name)
                    strWhereBank.Append("' OR ENTITE.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                    strWhereBank.Append(Entity_Name)
                    strWhereBank.Append("')) ")
                Else
                    strWhereBank.Append(" AND (ENTITE.VPNAME = '")
                    strWhereBank.Append(Entity_Name)
                    strWhereBank.Append("' OR ENTITE.ATTACH_ENTITY in (SELECT ATTACH_ENTITY FROM ENTITE WHERE VPNAME='")
                    strWhereBank.Append(Entity_Name)
                    strWhereBank.Append("') OR ENTITE.VPNAME in (SELECT ATTACH_ENTITY FROM ENTITE WHERE VPNAME='")
                    strWhereBank.Append(Entity_Name)
                    strWhereBank.Append("'))")
                End If
                ' The count and data queries use the same join and the same filters, so the
                ' pagination total matches the rows that can be paged through.
                p_strSQLCount.Append("SELECT COUNT(*) AS NUMELMNT FROM ENTITE,SIGN_ENT WHERE ENTITE.VPNAME = SIGN_ENT.VPNAME AND ")
                p_strSQLCount.Append(" ENTITE.TYPE_PARTENAIRE<>1 ")
                p_strSQLCount.Append(strWhereBank.ToString())
                p_strSQLCount.Append(strWhere)

                p_strSQL.Append("SELECT ENTITE.VPNAME,ENTITE.NOM,SIGN_ENT.ADRESSE1,SIGN_ENT.ADRESSE2,SIGN_ENT.ADRESSE3,SIGN_ENT.CODE_POSTAL,SIGN_ENT.VILLE,SIGN_ENT.CODEPAYS,SIGN_ENT.ID_ENTREPRISE_OTHE FROM SIGN_ENT,ENTITE WHERE ENTITE.VPNAME = SIGN_ENT.VPNAME AND ")
                p_strSQL.Append(" ENTITE.TYPE_PARTENAIRE<>1 ")
                p_strSQL.Append(strWhereBank.ToString())
                p_strSQL.Append(strWhere)
                ' ORDER BY goes only on the data query, since ordering does not change a count.
                p_strSQL.Append(" ORDER BY ENTITE.NOM ASC ")
                'END
                p_strFunc = "CreanChange()"

            ElseIf String.Compare(p_strTypeMenu, "CREANRUM") = 0 Then
                If Not String.IsNullOrEmpty(p_strWord) Then
                    strWhere.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE(N'")
                    strWhere.Append(p_strWord.Replace("'", "''"))
                    strWhere.Append("%')}")
                End If

                ' Unlike CREAN, the non-type-2 case here lists only the entity itself, with no
                ' siblings or parent.
                If Entity_Type = 2 Then
                    strWhereBank.Append(" AND (ENTITE.VPNAME = '")
                    strWhereBank.Append(Entity_Name)
                    strWhereBank.Append("' OR ENTITE.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                    strWhereBank.Append(Entity_Name)
                    strWhereBank.Append("')) ")
                Else
                    strWhereBank.Append(" AND (ENTITE.VPNAME = '")
                    strWhereBank.Append(Entity_Name)
                    strWhereBank.Append("')")
                End If

                ' Entities that already have a row in MDTECOMPRUM are left out of this list
                ' whatever the search word is.
                strWhereBank.Append(" AND ENTITE.VPNAME NOT IN (SELECT VPNAME FROM MDTECOMPRUM) ")
                p_strSQLCount.Append("SELECT COUNT(*) AS NUMELMNT FROM ENTITE WHERE ")
                p_strSQLCount.Append(" ENTITE.TYPE_PARTENAIRE<>1 ")
                p_strSQLCount.Append(strWhereBank.ToString())
                p_strSQLCount.Append(strWhere)

                p_strSQL.Append("SELECT ENTITE.VPNAME,ENTITE.NOM FROM ENTITE WHERE ")
                p_strSQL.Append(" ENTITE.TYPE_PARTENAIRE<>1 ")
                p_strSQL.Append(strWhereBank.ToString())
                p_strSQL.Append(strWhere)
                p_strSQL.Append(" ORDER BY ENTITE.NOM ASC ")
                'END
                p_strFunc = ""
            ElseIf String.Compare(p_strTypeMenu, "ICS") = 0 Then
                If Not String.IsNullOrEmpty(p_strWord) Then
                    ' Padding to 35 characters lets every Substring below read its full range even
                    ' for a short word. Characters past position 35 are never read.
                    p_strWord = p_strWord.PadRight(35, " "c)
                    ' The word is sliced as COUNTRY (0–2), KEYCTRL (2–4), CODE (4–7) and IDCREAN
                    ' (7–35), and each later slice is tested only if the earlier one was not
                    ' blank. For example, "FR12" filters COUNTRY like FR% and KEYCTRL like 12%,
                    ' then stops because the CODE slice is blank.
                    strCtrl = p_strWord.Substring(0, 2).Trim
                    If Not String.IsNullOrEmpty(strCtrl) Then
                        strWhere.Append(" AND {fn UCASE(COUNTRY)} like {fn UCASE(N'")
                        strWhere.Append(strCtrl.Replace("'", "''"))
                        strWhere.Append("%')}")
                        strCtrl = p_strWord.Substring(2, 2).Trim
                        If Not String.IsNullOrEmpty(strCtrl) Then
                            strWhere.Append(" AND {fn UCASE(KEYCTRL)} like {fn UCASE(N'")
                            strWhere.Append(strCtrl.Replace("'", "''"))
                            strWhere.Append("%')}")
                            strCtrl = p_strWord.Substring(4, 3).Trim
                            If Not String.IsNullOrEmpty(strCtrl) Then
                                strWhere.Append(" AND {fn UCASE(CODE)} like {fn UCASE(N'")
                                strWhere.Append(strCtrl.Replace("'", "''"))
                                strWhere.Append("%')}")
                                strCtrl = p_strWord.Substring(7, 28).Trim
                                If Not String.IsNullOrEmpty(strCtrl) Then
                                    strWhere.Append(" AND {fn UCASE(IDCREAN)} like {fn UCASE(N'")
                                    strWhere.Append(strCtrl.Replace("'", "''"))
                                    strWhere.Append("%')}")
                                End If
                            End If
                        End If

                    End If
                End If
                ' For ICS, VARNAME must be present: ToString on a missing entry throws, and the
                ' Catch below reports it as a 61024 error.
                If String.Compare(p_objValues.Item("VARNAME").ToString(), "CREAN") = 0 Then
                    strWhere.Append(" AND CREAN = N'")
                    ' If VARVALUE is missing, the filter becomes CREAN = N'' instead of being
                    ' dropped.
                    strWhere.Append(If(p_objValues.Item("VARVALUE") Is Nothing, "", p_objValues.Item("VARVALUE").ToString.Replace("'", "''")))
                    strWhere.Append("'")
                    p_strFunc = ""
                ElseIf String.Compare(p_objValues.Item("VARNAME").ToString(), "CREANSEARCH") = 0 Then
                    ' CREANSEARCH differs from CREAN: with no VARVALUE it adds no CREAN filter at
                    ' all.
                    If p_objValues.Item("VARVALUE") IsNot Nothing Then
                        strWhere.Append(" AND CREAN = N'")
                        strWhere.Append(p_objValues.Item("VARVALUE").ToString.Replace("'", "''"))
                        strWhere.Append("'")

                    End If
                    p_strFunc = ""
                    'Ajout - ANOMALIE 134
                ElseIf String.Compare(p_objValues.Item("VARNAME").ToString(), "CREANCYCLE") = 0 Then
                    ' The CASE maps NULL IDICS values to 0 because a NULL inside a NOT IN list
                    ' makes the test unknown for every row, which would empty the result.
                    strWhere.Append(" AND IDICS NOT IN (SELECT CASE WHEN IDICS IS NULL THEN 0 ELSE IDICS END FROM MDTECYCLEVIE WHERE VPNAME = '")
                    strWhere.Append(Entity_Name)
                    strWhere.Append("' )")
                    p_strFunc = ""
                ElseIf String.Compare(p_objValues.Item("VARNAME").ToString(), "CREANSIGNELECT") = 0 Then
                    strWhere.Append(" AND IDICS NOT IN (SELECT CASE WHEN IDICS IS NULL THEN 0 ELSE IDICS END FROM MDTESIGNELECT WHERE VPNAME = '")
                    strWhere.Append(Entity_Name)
                    strWhere.Append("' )")
                    p_strFunc = ""
                ElseIf String.Compare(p_objValues.Item("VARNAME").ToString(), "CREANOPTIMP") = 0 Then
                    strWhere.Append(" AND IDICS NOT IN (SELECT CASE WHEN IDICS IS NULL THEN 0 ELSE IDICS END FROM MDTEOPTIMP WHERE VPNAME = '")
                    strWhere.Append(Entity_Name)
                    strWhere.Append("' )")
                    ' The function name set here reaches the <func> element of the output
                    ' unchanged.
                    p_strFunc = "AccessCeaIcs()"
                    'Fin ajout
                ElseIf String.Compare(p_objValues.Item("VARNAME").ToString(), "CREANMODMASS") = 0 Then
                    strWhere.Append(" AND CREAN = N'")
                    strWhere.Append(If(p_objValues.Item("VARVALUE") Is Nothing, "", p_objValues.Item("VARVALUE").ToString.Replace("'", "''")))
                    strWhere.Append("'")
                    p_strFunc = "IcsChange()"
                Else
                    ' Any other VARNAME adds no extra filter and uses IcsChange().
                    p_strFunc = "IcsChange()"
                End If

                ' The ICS condition begins directly with VPNAME and not with " AND". The collected
                ' strWhere fragments then follow it.
                strWhereBank.Append(" VPNAME = '")
                strWhereBank.Append(Entity_Name)
                strWhereBank.Append("' ")
                strWhereBank.Append(strWhere.ToString())

                p_strSQLCount.Append("SELECT COUNT(*) AS NUMELMNT FROM ICS WHERE ")
                p_strSQLCount.Append(strWhereBank.ToString())

                p_strSQL.Append("SELECT IDICS,COUNTRY,KEYCTRL,CODE,IDCREAN FROM ICS WHERE ")
                p_strSQL.Append(strWhereBank.ToString())
                p_strSQL.Append(" ORDER BY COUNTRY ASC, KEYCTRL ASC, CODE ASC, IDCREAN ASC ")
            ElseIf String.Compare(p_strTypeMenu, "PAYEUR1") = 0 Then
                If Not String.IsNullOrEmpty(p_strWord) Then
                    ' benef is read only when a word was typed, and it must then be present.
                    ' "NAME" searches BENEF_LABEL; any other value searches BENEF_NAME.
                    If String.Compare(p_objValues.Item("benef").ToString(), "NAME") = 0 Then
                        strWhere.Append(" AND {fn UCASE(BENEF.BENEF_LABEL)} LIKE {fn UCASE(N'")
                        strWhere.Append(p_strWord.Replace("'", "''"))
                        strWhere.Append("%')} ")
                    Else
                        strWhere.Append(" AND {fn UCASE(BENEF.BENEF_NAME)} LIKE {fn UCASE(N'")
                        strWhere.Append(p_strWord.Replace("'", "''"))
                        strWhere.Append("%')} ")
                    End If
                End If
                ' The RIB type filter applies whether or not a word was typed.
                strWhere.Append(" AND BENEF.BENEF_RIB_TYPE = 1 ")


                strWhereBank.Append(" VPNAME='")
                strWhereBank.Append(Entity_Name)
                strWhereBank.Append("'")
                strWhereBank.Append(" AND (TYPE=2 OR TYPE=3) ")
                strWhereBank.Append(strWhere.ToString())
                ' GetSEPAZoneSQLList output is inserted as-is between the parentheses of IN, so it
                ' must already be a SQL value list.
                strWhereBank.Append(" AND BENEF.BENEF_BANK_COUNTRY IN (")
                strWhereBank.Append(GetSEPAZoneSQLList())
                strWhereBank.Append(")")


                p_strSQLCount.Append("SELECT COUNT(*) AS NUMELMNT FROM BENEF WHERE ")
                p_strSQLCount.Append(strWhereBank.ToString())


                p_strSQL.Append("SELECT BENEF_NAME,BENEF_LABEL,BENEF_COUNTRY,BENEF_BANK_NAME,BENEF_BANK_COUNTRY,BENEF_BIC_CODE,BENEF_BIC_CODE1,BENEF_RIB_TYPE,BENEF_RIB,BENEF_TOWN,BENEF_BANK_TOWN,BENEF_ADDRESS,BENEF_POST_CODE,BENEF_EMAIL FROM BENEF WHERE ")
                p_strSQL.Append(strWhereBank.ToString())
                p_strSQL.Append(" ORDER BY BENEF_NAME ASC")

                p_strFunc = ""
            ElseIf String.Compare(p_strTypeMenu, "PAYEUR2_BIS") = 0 Then
                If Not String.IsNullOrEmpty(p_strWord) Then
                    If String.Compare(p_objValues.Item("benef").ToString(), "NAME") = 0 Then
                        strWhere.Append(" AND {fn UCASE(BENEF.BENEF_LABEL)} LIKE {fn UCASE(N'")
                        strWhere.Append(p_strWord.Replace("'", "''"))
                        strWhere.Append("%')} ")
                    Else
                        strWhere.Append(" AND {fn UCASE(BENEF.BENEF_NAME)} LIKE {fn UCASE(N'")
                        strWhere.Append(p_strWord.Replace("'", "''"))
                        strWhere.Append("%')} ")
                    End If
                End If
                strWhere.Append(" AND BENEF.BENEF_RIB_TYPE = 1 ")


                ' GRP must be present for this type. It is compared with LIKE without an added
                ' "%", so it matches as a pattern only if it already contains wildcards.
                strWhereBank.Append("GRP_BENEF.VPNAME='" & Entity_Name & "' ")
                strWhereBank.Append(strWhere.ToString())
                strWhereBank.Append(" AND GRP_BENEF.LIBELLE LIKE N'" & p_objValues.Item("GRP").ToString().Replace("'", "''") & "'")

                ' Groups listed in AUTOACCBENE for the current User_Name are left out, and so are
                ' their beneficiaries.
                strWhereBank.Append(" AND GRP_BENEF_LIST.IDGRP NOT IN (SELECT IDGRP FROM AUTOACCBENE WHERE AUTOACCBENE.VUNAME='" & User_Name & "')")
                strWhereBank.Append(" AND GRP_BENEF_LIST.BENEF_NAME IN (SELECT BENEF_NAME FROM BENEF WHERE (TYPE=2 Or TYPE=3)  AND VPNAME='" & Entity_Name & "' ) ")
                ' These join conditions tie the three tables together; without them the FROM list
                ' would form a cross product.
                strWhereBank.Append(" AND GRP_BENEF.VPNAME=GRP_BENEF_LIST.VPNAME AND GRP_BENEF.VPNAME=BENEF.VPNAME and GRP_BENEF_LIST.BENEF_NAME=BENEF.BENEF_NAME and GRP_BENEF.IDGRP=GRP_BENEF_LIST.IDGRP ")

                ' COUNT(DISTINCT …) mirrors the GROUP BY of the data query. A beneficiary found in
                ' two matching groups is counted once and listed once.
                p_strSQLCount.Append("SELECT COUNT(DISTINCT(GRP_BENEF_LIST.BENEF_NAME)) AS NUMELMNT FROM GRP_BENEF,GRP_BENEF_LIST,BENEF WHERE ")
                p_strSQLCount.Append(strWhereBank.ToString())


                p_strSQL.Append("SELECT GRP_BENEF_LIST.BENEF_NAME,BENEF_LABEL,BENEF_COUNTRY,BENEF_BANK_NAME,BENEF_BANK_COUNTRY,BENEF_BIC_CODE,BENEF_BIC_CODE1,BENEF_RIB_TYPE,BENEF_RIB,BENEF_TOWN,BENEF_BANK_TOWN,BENEF_ADDRESS,BENEF_POST_CODE,BENEF_EMAIL FROM GRP_BENEF,GRP_BENEF_LIST,BENEF WHERE ")
                p_strSQL.Append(strWhereBank.ToString())
                ' The GROUP BY covers every selected column, so it only removes duplicate
                ' beneficiaries brought in through several groups.
                p_strSQL.Append(" GROUP BY GRP_BENEF_LIST.BENEF_NAME,BENEF_LABEL,BENEF_COUNTRY,BENEF_BANK_NAME,BENEF_BANK_COUNTRY,BENEF_BIC_CODE,BENEF_BIC_CODE1,BENEF_RIB_TYPE,BENEF_RIB,BENEF_TOWN,BENEF_BANK_TOWN,BENEF_ADDRESS,BENEF_POST_CODE,BENEF_EMAIL ORDER BY GRP_BENEF_LIST.BENEF_NAME ASC")

                p_strFunc = ""
            ElseIf String.Compare(p_strTypeMenu, "PAYEUR2") = 0 Then
                If Not String.IsNullOrEmpty(p_strWord) Then
                    strWhere.Append(" AND {fn UCASE(GRP_BENEF.LIBELLE)} LIKE {fn UCASE(N'" & p_strWord.Replace("'", "''") & "%')} ")
                End If

                strWhereBank.Append("GRP_BENEF.VPNAME='" & Entity_Name & "'")
                strWhereBank.Append(strWhere.ToString())
                ' The same AUTOACCBENE exclusion as PAYEUR2_BIS, applied here directly to
                ' GRP_BENEF, the only table in the FROM list.
                strWhereBank.Append(" AND IDGRP NOT IN (SELECT IDGRP FROM AUTOACCBENE WHERE AUTOACCBENE.VUNAME='" & User_Name & "') ")

                p_strSQLCount.Append(" SELECT count(*) as NUMELMNT FROM GRP_BENEF WHERE ")
                p_strSQLCount.Append(strWhereBank.ToString())

                p_strSQL.Append(" SELECT GRP_BENEF.LIBELLE from GRP_BENEF WHERE ")
                p_strSQL.Append(strWhereBank.ToString())
                p_strSQL.Append(" ORDER BY GRP_BENEF.LIBELLE")
                p_strFunc = ""
            ElseIf String.Compare(p_strTypeMenu, "GRPMDTE") = 0 Then
                If Not String.IsNullOrEmpty(p_strWord) Then
                    strWhere.Append(" AND {fn UCASE(MDTEGRP.LIBELLE)} LIKE {fn UCASE(N'" & p_strWord.Replace("'", "''") & "%')} ")
                End If

                ' Joining MDTEGRPUSR on VUNAME limits the list to groups of this entity that the
                ' current user belongs to.
                strWhereBank.Append("MDTEGRP.IDGRP = MDTEGRPUSR.IDGRP AND MDTEGRP.VPNAME='" & Entity_Name & "' AND MDTEGRPUSR.VUNAME = '" & User_Name & "' ")
                strWhereBank.Append(strWhere.ToString())

                p_strSQLCount.Append("SELECT COUNT(*) AS NUMELMNT FROM MDTEGRP,MDTEGRPUSR WHERE ")
                p_strSQLCount.Append(strWhereBank.ToString())

                p_strSQL.Append("SELECT MDTEGRP.IDGRP,MDTEGRP.LIBELLE FROM MDTEGRP,MDTEGRPUSR WHERE ")
                p_strSQL.Append(strWhereBank.ToString())
                p_strSQL.Append(" ORDER BY MDTEGRP.LIBELLE ASC ")
                p_strFunc = ""
            End If
        Catch ex As Exception
            ' Same pattern as the caller: the first failure carries its stack trace inside an XML
            ' comment, and later failures carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[61024]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[61024]" + ex.Message)
            End If
        Finally
            ' The Finally block runs on both paths; the output builders are left as filled for the
            ' caller.
            strWhere = Nothing
            strCtrl = Nothing
            strWhereBank = Nothing
        End Try
    End Sub
End Class
