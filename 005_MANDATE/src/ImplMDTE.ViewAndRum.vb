' Builds the XML fragment that a mandate view screen renders, and composes mandate reference (RUM)
' strings. ImplView opens one ADO connection and checks access. It fills in a missing creditor,
' address and ICS in the request data, which is passed ByRef so the defaults written there
' persist. It then appends elements for e-signature, beneficiary rights, base URLs, import options
' and paging, and branches on the command to the add or modify helpers, computing a cycle status
' for CONFIRM. In the Autogen Rum region, m_CalCulRumPerso assembles a reference from a
' query-string configuration of numbered fields, m_GetFormaDate translates its date patterns, and
' m_CalCulRumAuto builds a fixed-layout default; both read request keys such as CREAN and
' ICS_LABEL that ImplView may have filled.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.Specialized
Imports ADODB
Imports System.Web
Imports System.Globalization


Partial Public Class ImplMDTE
    Inherits BASE


#Region "Read"
    '---------------------------------------------------------------------------------------
    ' Method   : IMDTE_View
    ' DateTime : 15/06/2005
    ' Purpose  : Afficher le bloc mandat 
    '---------------------------------------------------------------------------------------
    '
    Public Function ImplView(ByVal p_strCmd As String, ByVal p_strIdMandat As String, ByRef p_oValues As REQUESTDATA) As String
        ' Accumulates sibling XML elements with no enclosing root, starting with a 4096-character
        ' capacity.
        Dim sReturn As New System.Text.StringBuilder("", 4096)
        Dim cnADO As New ADODB.Connection
        Dim cmdADO As New ADODB.Command
        ' Starts as Nothing so the Catch handler can pass it to FreeDbContext even when the
        ' failure happens before any query has run.
        Dim rdADO As ADODB.Recordset = Nothing
        Dim strSQL As New System.Text.StringBuilder("", 512)
        Dim strStatus As String = ""

        ' Stays empty unless every step succeeds; the built XML is assigned only after the
        ' connection has been closed.
        ImplView = ""

        Try

            Call InitCommand(cmdADO, True)
            ' Set before Open so that recordsets from this connection use client-side cursors.
            cnADO.CursorLocation = CursorLocationEnum.adUseClient
            cnADO.Open(Dsn_Fi)
            Call InitConnection(cnADO)
            cmdADO.ActiveConnection = cnADO

            ' Any exception raised here, or anywhere else in the Try block, is caught below and
            ' re-raised with the [61001] prefix.
            If Not IsMdtAccess(Entity_Name, cmdADO, "MASTERMDTE") Then
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' Entity names are wrapped in CDATA so that characters such as < or & cannot break the
            ' fragment; surrounding spaces are trimmed.
            Call sReturn.Append("<EntityName><![CDATA[")
            Call sReturn.Append(Entity_Name.Trim)
            Call sReturn.Append("]]></EntityName>")

            Call sReturn.Append("<FullEntityName><![CDATA[")
            Call sReturn.Append(FullEntity_Name.Trim)
            Call sReturn.Append("]]></FullEntityName>")


            ' Only when no creditor was supplied does the current entity become the creditor; its
            ' address is then read from SIGN_ENT and stored back into the request values.
            If p_oValues.Item("CREAN") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CREAN").ToString) Then
                p_oValues.Item("CREAN") = Entity_Name.Trim
                p_oValues.Item("CREAN_LABEL") = FullEntity_Name.Trim

                Call strSQL.Append("SELECT SIGN_ENT.ADRESSE1,SIGN_ENT.ADRESSE2,SIGN_ENT.ADRESSE3,SIGN_ENT.CODE_POSTAL,SIGN_ENT.VILLE,SIGN_ENT.CODEPAYS FROM SIGN_ENT WHERE SIGN_ENT.VPNAME = '")
                ' Single quotes are doubled so the value stays inside the SQL string literal.
                Call strSQL.Append(Replace(CStr(p_oValues.Item("CREAN")), "'", "''"))
                Call strSQL.Append("'")
                cmdADO.CommandText = strSQL.ToString


                rdADO = cmdADO.Execute

                ' The same builder is reused for every query, so it is emptied after each command
                ' text is taken.
                Call strSQL.Remove(0, strSQL.Length)

                ' When SIGN_ENT has no row for the entity, the address keys are left unset.
                If Not rdADO.EOF Then
                    p_oValues.Item("CREAN_ADR1") = rdADO.Fields("ADRESSE1").Value.ToString
                    p_oValues.Item("CREAN_ADR2") = rdADO.Fields("ADRESSE2").Value.ToString
                    p_oValues.Item("CREAN_ADR3") = rdADO.Fields("ADRESSE3").Value.ToString
                    p_oValues.Item("CREAN_CPT") = rdADO.Fields("CODE_POSTAL").Value.ToString
                    p_oValues.Item("CREAN_CITY") = rdADO.Fields("VILLE").Value.ToString
                    p_oValues.Item("CREAN_CNT") = rdADO.Fields("CODEPAYS").Value.ToString
                End If
                ' The recordset is closed and released before the variable is reused for the next
                ' Execute.
                rdADO.Close()
                rdADO = Nothing

            End If

            'if executed from type of message field ICS empty
            If p_oValues.Item("ICS") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("ICS").ToString) Then
                ' When no ICS was given, this looks up the creditor's default ICS (USEDEFAULT = 1)
                ' within the current entity; CREAN is the entity name here if it was defaulted
                ' above. The N prefix makes the literal Unicode.
                Call strSQL.Append("SELECT IDICS,COUNTRY,KEYCTRL,CODE,IDCREAN FROM ICS WHERE CREAN = N'")
                Call strSQL.Append(Replace(CStr(p_oValues.Item("CREAN")), "'", "''"))
                Call strSQL.Append("' AND USEDEFAULT = 1 AND VPNAME='")
                Call strSQL.Append(Replace(Entity_Name, "'", "''"))
                Call strSQL.Append("'")
                cmdADO.CommandText = strSQL.ToString


                rdADO = cmdADO.Execute

                Call strSQL.Remove(0, strSQL.Length)

                If Not rdADO.EOF Then
                    p_oValues.Item("ICS") = rdADO.Fields("IDICS").Value.ToString
                    ' The label joins four columns with no separator; for example COUNTRY "AA",
                    ' KEYCTRL "11", CODE "ZZZ" and IDCREAN "123" give "AA11ZZZ123". Field 7 of the
                    ' custom RUM reads this label.
                    p_oValues.Item("ICS_LABEL") = rdADO.Fields("COUNTRY").Value.ToString & rdADO.Fields("KEYCTRL").Value.ToString & rdADO.Fields("CODE").Value.ToString & rdADO.Fields("IDCREAN").Value.ToString
                End If
                rdADO.Close()
                rdADO = Nothing

            End If


            ' Runs whenever an ICS is now known, whether it was supplied or found by the default
            ' lookup.
            If Not (p_oValues.Item("ICS") Is Nothing) AndAlso Not String.IsNullOrEmpty(p_oValues.Item("ICS").ToString) Then

                'select serveur if doesn't exist
                strSQL.Append("SELECT MDTESIGNELECT.SERVERID FROM ICS LEFT OUTER JOIN MDTESIGNELECT ON (ICS.IDICS = MDTESIGNELECT.IDICS OR MDTESIGNELECT.IDICS IS NULL) AND ICS.VPNAME = MDTESIGNELECT.VPNAME WHERE ICS.IDICS = ")
                ' CLng(Val()) keeps only the leading number, so "12abc" becomes 12 and "abc"
                ' becomes 0; no quoting is needed. The LEFT JOIN also matches signature rows whose
                ' IDICS is NULL.
                strSQL.Append(CLng(Val(p_oValues.Item("ICS").ToString)))
                strSQL.Append(" AND ICS.VPNAME = '")
                strSQL.Append(Replace(Entity_Name, "'", "''"))
                strSQL.Append("'")
                cmdADO.CommandText = strSQL.ToString
                ' Clearing the builder before Execute is harmless because CommandText already
                ' holds its own string.
                strSQL.Remove(0, strSQL.Length)

                rdADO = cmdADO.Execute
                ' Only the first row is inspected; <signelect/> is emitted when its SERVERID is
                ' not NULL. When the outer join finds no match, SERVERID is NULL and nothing is
                ' emitted.
                If Not rdADO.EOF Then
                    If Not TypeOf rdADO.Fields("SERVERID").Value Is DBNull Then
                        Call sReturn.Append("<signelect/>")

                    End If
                End If
                rdADO.Close()
                rdADO = Nothing

            End If

            ' The benefacc block is always emitted, with zero flags when the user has no row.
            Call sReturn.Append("<benefacc>")

            Call strSQL.Append("SELECT CREA,MOD FROM MDTEMODCREABENEF WHERE VUNAME = '")
            Call strSQL.Append(Replace(User_Name, "'", "''"))
            Call strSQL.Append("'")
            cmdADO.CommandText = strSQL.ToString

            rdADO = cmdADO.Execute

            Call strSQL.Remove(0, strSQL.Length)

            ' Only the first row for the user is used; without a row, both mod and crea are
            ' written as 0.
            If Not rdADO.EOF Then
                Call sReturn.Append("<mod>")
                Call sReturn.Append(rdADO.Fields("MOD").Value.ToString)
                Call sReturn.Append("</mod>")

                Call sReturn.Append("<crea>")
                Call sReturn.Append(rdADO.Fields("CREA").Value.ToString)
                Call sReturn.Append("</crea>")
            Else
                Call sReturn.Append("<mod>0</mod>")
                Call sReturn.Append("<crea>0</crea>")
            End If
            rdADO.Close()
            rdADO = Nothing

            Call sReturn.Append("</benefacc>")

            Call sReturn.Append("<lsturl>")

            ' Every base URL registered for service MANDATFR in this entity is listed, each in
            ' CDATA; an entity with none yields an empty lsturl element.
            Call strSQL.Append("select BASEURL from LSTURLBASE WHERE SERVICE = 'MANDATFR' AND VPNAME = '")
            Call strSQL.Append(Replace(Entity_Name, "'", "''"))
            Call strSQL.Append("'")
            cmdADO.CommandText = strSQL.ToString

            rdADO = cmdADO.Execute
            Call strSQL.Remove(0, strSQL.Length)

            Do While Not rdADO.EOF
                Call sReturn.Append("<url><![CDATA[")
                Call sReturn.Append(rdADO.Fields("BASEURL").Value.ToString)
                Call sReturn.Append("]]></url>")
                Call rdADO.MoveNext()
            Loop

            rdADO.Close()
            rdADO = Nothing

            Call sReturn.Append("</lsturl>")


            ' The import options are added only for MOD and MOD+; the comparison is
            ' case-sensitive.
            If String.Compare(p_strCmd, "MOD+") = 0 OrElse String.Compare(p_strCmd, "MOD") = 0 Then
                Call sReturn.Append("<optimp>")

                ' The UNION returns the options row tied to this mandate's ICS plus the
                ' entity-wide row whose IDICS is NULL, reported as 0. ORDER BY IDICS DESC puts the
                ' ICS-specific row first; for a mandate on ICS 42 the rows come as 42, then 0.
                strSQL.Append("SELECT DBMODIMP,DBMODCREAN,DBMODICS,DBMODRUM,DBMODBANKDEB,DBMODIBANDEB,IDICS FROM MDTEOPTIMP WHERE VPNAME = '")
                strSQL.Append(Replace(Entity_Name, "'", "''"))
                strSQL.Append("'")
                strSQL.Append(" AND IDICS in (SELECT IDICS FROM MDTMASTER WHERE VPNAME = '")
                strSQL.Append(Replace(Entity_Name, "'", "''"))
                strSQL.Append("' AND IDMANDAT = ")
                ' The mandate id goes through CLng(Val()), so non-numeric text becomes 0 and
                ' matches no mandate.
                strSQL.Append(CLng(Val(p_strIdMandat)))
                strSQL.Append(")")
                strSQL.Append(" UNION ")
                strSQL.Append("SELECT DBMODIMP,DBMODCREAN,DBMODICS,DBMODRUM,DBMODBANKDEB,DBMODIBANDEB,0 FROM MDTEOPTIMP WHERE VPNAME = '")
                strSQL.Append(Replace(Entity_Name, "'", "''"))
                strSQL.Append("'")
                strSQL.Append(" AND IDICS IS NULL ORDER BY IDICS DESC")
                cmdADO.CommandText = strSQL.ToString

                strSQL.Remove(0, strSQL.Length)

                rdADO = cmdADO.Execute

                ' When neither row exists, optimp is emitted empty.
                If Not rdADO.EOF Then
                    Call DbDataBinding(sReturn, rdADO, False, False)
                End If
                rdADO.Close()
                rdADO = Nothing

                Call sReturn.Append("</optimp>")

            End If


            ' Paging values are echoed as given whenever the key exists, even if the value is
            ' empty.
            If Not p_oValues.Item("PG_CUR") Is Nothing Then
                Call sReturn.Append("<pgcur>")
                Call sReturn.Append(p_oValues.Item("PG_CUR"))
                Call sReturn.Append("</pgcur>")
            End If

            If Not p_oValues.Item("PG_NB") Is Nothing Then
                Call sReturn.Append("<pgnb>")
                Call sReturn.Append(p_oValues.Item("PG_NB"))
                Call sReturn.Append("</pgnb>")
            End If

            ' Dispatch on the command; any value other than ADD, MOD, CONFIRM or MOD+ emits no cmd
            ' element and no mandate block.
            If String.Compare(p_strCmd, "ADD") = 0 Then
                Call m_ViewAddMandat(sReturn, p_oValues)
                Call sReturn.Append("<cmd>ADD</cmd>")

            ElseIf String.Compare(p_strCmd, "MOD") = 0 Then
                ' MOD loads the mandate through the open command but is echoed back as MOD+, so
                ' the following request takes the MOD+ branch, which renders from the request
                ' values.
                Call m_ViewModMandat(sReturn, p_strIdMandat, cmdADO)
                Call sReturn.Append("<cmd>MOD+</cmd>")

            ElseIf String.Compare(p_strCmd, "CONFIRM") = 0 Then

                ' CONFIRM redisplays the submitted values through the add view, then decides
                ' whether a signature date is required.
                Call m_ViewAddMandat(sReturn, p_oValues)
                Call sReturn.Append("<cmd>CONFIRM</cmd>")

                ' FROMCMD must be present, because calling ToString on a missing key throws and
                ' ends up as a [61001] error. Contains matches both MOD and MOD+.
                If p_oValues.Item("FROMCMD").ToString.Contains("MOD") Then 'Modification

                    ' If INCOMP is absent or holds any value other than "OK", the status comes
                    ' from the cycle with the MOD action. Both the _INIT and the current payer
                    ' values are passed, and a missing key becomes an empty string. INCOMP "OK"
                    ' fixes the status at "3".
                    If p_oValues.Item("INCOMP") Is Nothing Then
                        strStatus = m_GetStatusFromCycle(cmdADO, p_oValues.Item("ICS").ToString, "MOD", p_oValues.Item("SCHEMA").ToString, p_oValues.Item("DATEMIGROPT").ToString, 0, p_oValues.Item("TYPERECUR").ToString, If(p_oValues.Item("PAYEUR_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_INIT").ToString), If(p_oValues.Item("PAYEUR_LABEL_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_LABEL_INIT").ToString), If(p_oValues.Item("PAYEUR_BIC_CODE_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_BIC_CODE_INIT").ToString), If(p_oValues.Item("PAYEUR_CPT_CODE_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE_INIT").ToString), If(p_oValues.Item("CNTNUMID_INIT") Is Nothing, "", p_oValues.Item("CNTNUMID_INIT").ToString), If(p_oValues.Item("PAYEUR") Is Nothing, "", p_oValues.Item("PAYEUR").ToString), If(p_oValues.Item("PAYEUR_NAME") Is Nothing, "", p_oValues.Item("PAYEUR_NAME").ToString), If(p_oValues.Item("PAYEUR_BIC_CODE") Is Nothing, "", p_oValues.Item("PAYEUR_BIC_CODE").ToString), If(p_oValues.Item("PAYEUR_CPT_CODE") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE").ToString), If(p_oValues.Item("CNTNUMID") Is Nothing, "", p_oValues.Item("CNTNUMID").ToString))
                    ElseIf String.Compare(p_oValues.Item("INCOMP").ToString, "OK") = 0 Then
                        strStatus = "3"
                    Else
                        strStatus = m_GetStatusFromCycle(cmdADO, p_oValues.Item("ICS").ToString, "MOD", p_oValues.Item("SCHEMA").ToString, p_oValues.Item("DATEMIGROPT").ToString, 0, p_oValues.Item("TYPERECUR").ToString, If(p_oValues.Item("PAYEUR_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_INIT").ToString), If(p_oValues.Item("PAYEUR_LABEL_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_LABEL_INIT").ToString), If(p_oValues.Item("PAYEUR_BIC_CODE_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_BIC_CODE_INIT").ToString), If(p_oValues.Item("PAYEUR_CPT_CODE_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE_INIT").ToString), If(p_oValues.Item("CNTNUMID_INIT") Is Nothing, "", p_oValues.Item("CNTNUMID_INIT").ToString), If(p_oValues.Item("PAYEUR") Is Nothing, "", p_oValues.Item("PAYEUR").ToString), If(p_oValues.Item("PAYEUR_NAME") Is Nothing, "", p_oValues.Item("PAYEUR_NAME").ToString), If(p_oValues.Item("PAYEUR_BIC_CODE") Is Nothing, "", p_oValues.Item("PAYEUR_BIC_CODE").ToString), If(p_oValues.Item("PAYEUR_CPT_CODE") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE").ToString), If(p_oValues.Item("CNTNUMID") Is Nothing, "", p_oValues.Item("CNTNUMID").ToString))
                    End If

                End If

                ' Requires an exact ADD. Creation passes empty strings for all ten payer
                ' arguments.
                If String.Compare(p_oValues.Item("FROMCMD").ToString, "ADD") = 0 Then 'Creation
                    If p_oValues.Item("INCOMP") Is Nothing Then
                        strStatus = m_GetStatusFromCycle(cmdADO, p_oValues.Item("ICS").ToString, "CREA", p_oValues.Item("SCHEMA").ToString, p_oValues.Item("DATEMIGROPT").ToString, 0, p_oValues.Item("TYPERECUR").ToString, "", "", "", "", "", "", "", "", "", "")
                    ElseIf String.Compare(p_oValues.Item("INCOMP").ToString, "OK") = 0 Then
                        strStatus = "3"
                    Else
                        strStatus = m_GetStatusFromCycle(cmdADO, p_oValues.Item("ICS").ToString, "CREA", p_oValues.Item("SCHEMA").ToString, p_oValues.Item("DATEMIGROPT").ToString, 0, p_oValues.Item("TYPERECUR").ToString, "", "", "", "", "", "", "", "", "", "")
                    End If
                End If

                ' Unless the status is "6" or "3", a missing or empty DATESIGN adds
                ' <errordatesign/>. If FROMCMD is neither ADD nor contains MOD, strStatus stays ""
                ' and the check still applies. For example, FROMCMD "ADD" with INCOMP "OK" gives
                ' "3" and no error element.
                If Not strStatus = "6" AndAlso Not strStatus = "3" Then
                    If p_oValues.Item("DATESIGN") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("DATESIGN").ToString) Then
                        sReturn.Append("<errordatesign/>")
                    End If
                End If

            ElseIf String.Compare(p_strCmd, "MOD+") = 0 Then
                ' This overload of m_ViewModMandat takes the request values instead of the
                ' command, so it renders posted data rather than re-reading the mandate.
                Call m_ViewModMandat(sReturn, p_strIdMandat, p_oValues)
                Call sReturn.Append("<cmd>MOD+</cmd>")
            End If

            ' On success every recordset has already been closed and set to Nothing, so only the
            ' command and connection remain to release.
            cmdADO = Nothing

            Call cnADO.Close()
            cnADO = Nothing

            ImplView = sReturn.ToString

        Catch e As Exception

            ' FreeDbContext receives whatever objects are still live. WriteStackTrace is a member
            ' flag: only the first error while it is False carries the stack trace inside an XML
            ' comment, and later errors carry just the message.
            Call FreeDbContext(rdADO, cmdADO, cnADO, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[61001]" + e.Message + "<!--" + e.StackTrace + "-->")
            Else
                Call RaiseComException("[61001]" + e.Message)
            End If
        Finally
            ' Only local builders are cleared here; the connection cleanup happens in the success
            ' path or in Catch.
            strSQL = Nothing
            strStatus = Nothing
        End Try
    End Function
#End Region

#Region "Autogen Rum"
    ''' <summary>
    ''' Maps the eight configuration date patterns (AA year, MM month, JJ day, HHMMSS time) to .NET
    ''' custom format strings; for example, "JJMMAA" becomes "ddMMyy". An unknown pattern returns
    ''' "", and DateTime.ToString treats an empty format as the general "G" format.
    ''' </summary>
    Private Function m_GetFormaDate(ByVal p_strFormaDateInit As String) As String
        m_GetFormaDate = ""
        Select Case p_strFormaDateInit
            Case "AAMMJJ"
                m_GetFormaDate = "yyMMdd"
            Case "AAAAMMJJ"
                m_GetFormaDate = "yyyyMMdd"
            Case "AAMMJJHHMMSS"
                m_GetFormaDate = "yyMMddHHmmss"
            Case "AAAAMMJJHHMMSS"
                m_GetFormaDate = "yyyyMMddHHmmss"

            Case "JJMMAA"
                m_GetFormaDate = "ddMMyy"
            Case "JJMMAAAA"
                m_GetFormaDate = "ddMMyyyy"
            Case "JJMMAAHHMMSS"
                m_GetFormaDate = "ddMMyyHHmmss"
            Case "JJMMAAAAHHMMSS"
                m_GetFormaDate = "ddMMyyyyHHmmss"
        End Select

    End Function

    'les numros de cases ici dbutent  partir de 1 
    'les balises dans le fichier de config qui contiennent les informations sur les positions, doivent manquer lorsqu'on ne veut pas tenir compte des cases 
    'les balises qui se rapportent aux sparateurs, doivent valoir vides si on doit tenir compte de leur prsence
    '
    Private Function m_CalCulRumPerso(ByVal p_strData As String, ByRef p_oValues As REQUESTDATA, ByRef p_objDateTime As DateTime) As String
        ' p_strData is parsed as a URL query string. Its listselected value gives field numbers 1
        ' to 13, and each one appends its part in the order listed, so a repeated number appends
        ' again and numbers outside 1 to 13 add nothing. The FIELD… keys that a selected field
        ' reads must be present, because ToString on a missing key throws. For example,
        ' listselected "1,11,8" gives the field 1 prefix, then separator 1, then the formatted
        ' date.
        Dim sReturn As String = ""
        Dim strArg As NameValueCollection = Nothing
        Dim sRegEx As Regex
        Dim oMatches As System.Collections.IEnumerator
        Dim iPosStr As Integer
        Dim iPosEnd As Integer
        Dim iSizeVal As Integer

        Dim strDateSign As String()
        Dim strDate As New StringBuilder("", 20)

        '
        strArg = HttpUtility.ParseQueryString(p_strData)
        ' Each run of digits is one field number, so "1,2;3" and "1 2 3" select the same fields;
        ' IgnoreCase has no effect on digits.
        sRegEx = New Regex("\d+", RegexOptions.IgnoreCase)
        oMatches = sRegEx.Matches(strArg("listselected").ToString).GetEnumerator

        '
        While oMatches.MoveNext()

            ' CInt throws when a digit run is too long for an Integer.
            Select Case CInt(oMatches.Current.ToString)

                'case1        champ 1 :  + si DATEMIGROPT = 1  sinon 00 
                Case 1
                    ' Field 1: FIELD1MIGR when DATEMIGROPT is exactly "1", otherwise FIELD1NEW,
                    ' including when the key is absent.
                    If Not p_oValues.Item("DATEMIGROPT") Is Nothing AndAlso String.Compare(p_oValues.Item("DATEMIGROPT").ToString, "1") = 0 Then
                        sReturn &= strArg("FIELD1MIGR").ToString
                    Else
                        sReturn &= strArg("FIELD1NEW").ToString
                    End If

                    'case2        ,    //       champ 2 :  C si schema= 0 sinon B 
                Case 2
                    ' Field 2 adds nothing without SCHEMA. Only "0" selects FIELD2CORE; every
                    ' other value, "3" included, selects FIELD2B2B, which differs from the
                    ' automatic reference.
                    If Not p_oValues.Item("SCHEMA") Is Nothing Then '2
                        If String.Compare(p_oValues.Item("SCHEMA").ToString, "0") = 0 Then
                            sReturn &= strArg("FIELD2CORE").ToString
                        Else
                            sReturn &= strArg("FIELD2B2B").ToString
                        End If

                    End If

                    'case3  //       champ 3 :  P  si oneOff=0 sinon R 
                Case 3
                    ' Field 3 adds nothing without TYPERECUR; "0" selects FIELD3PONC and anything
                    ' else FIELD3REC.
                    If Not p_oValues.Item("TYPERECUR") Is Nothing Then '3
                        If String.Compare(p_oValues.Item("TYPERECUR").ToString, "0") = 0 Then
                            sReturn &= strArg("FIELD3PONC").ToString
                        Else
                            sReturn &= strArg("FIELD3REC").ToString
                        End If
                    End If

                    'case4        ,//       champ 4 :  chiffres de la case 4 ds le creanC


                Case 4
                    ' Positions are 1-based and inclusive, and the end is clipped to the value's
                    ' length. With CREAN "ABCDEFGH", BEG 3 and END 5 this gives "CDE"; a
                    ' 4-character CREAN gives "CD"; one shorter than 3 adds nothing. Unlike fields
                    ' 5 and 10, CREAN must be present here.
                    iPosStr = CInt(strArg("FIELD4POSBEG").ToString)
                    iPosEnd = CInt(strArg("FIELD4POSEND").ToString)
                    iSizeVal = p_oValues.Item("CREAN").ToString.Length

                    If iSizeVal >= iPosStr Then
                        If iSizeVal <= iPosEnd Then
                            sReturn &= p_oValues.Item("CREAN").ToString.Substring(iPosStr - 1, iSizeVal - iPosStr + 1)
                        Else
                            sReturn &= p_oValues.Item("CREAN").ToString.Substring(iPosStr - 1, iPosEnd - iPosStr + 1)
                        End If
                    End If

                    'case5        ,    //       champ 5 :  chiffres de la case 5 du payeur
                Case 5
                    ' Same slicing as field 4, applied to PAYEUR and skipped when PAYEUR is
                    ' absent.
                    If Not p_oValues.Item("PAYEUR") Is Nothing Then '5
                        iPosStr = CInt(strArg("FIELD5POSBEG").ToString)
                        iPosEnd = CInt(strArg("FIELD5POSEND").ToString)
                        iSizeVal = p_oValues.Item("PAYEUR").ToString.Length

                        If iSizeVal >= iPosStr Then
                            If iSizeVal <= iPosEnd Then
                                sReturn &= p_oValues.Item("PAYEUR").ToString.Substring(iPosStr - 1, iSizeVal - iPosStr + 1)
                            Else
                                sReturn &= p_oValues.Item("PAYEUR").ToString.Substring(iPosStr - 1, iPosEnd - iPosStr + 1)
                            End If
                        End If
                    End If

                    'case6        ,    //       champ 6 :  pays du payeur 
                Case 6
                    ' Field 6 appends PAYEUR_CNT verbatim, and this key must be present.
                    sReturn &= p_oValues.Item("PAYEUR_CNT").ToString

                    'case7        ,    //       champ 7:  chiffres de la case 7 de l'ICS
                Case 7
                    iPosStr = CInt(strArg("FIELD7POSBEG").ToString)
                    iPosEnd = CInt(strArg("FIELD7POSEND").ToString)
                    ' Field 7 slices ICS_LABEL, the concatenated label ImplView stores when it
                    ' finds a default ICS.
                    iSizeVal = p_oValues.Item("ICS_LABEL").ToString.Length

                    If iSizeVal >= iPosStr Then
                        If iSizeVal <= iPosEnd Then
                            sReturn &= p_oValues.Item("ICS_LABEL").ToString.Substring(iPosStr - 1, iSizeVal - iPosStr + 1)
                        Else
                            sReturn &= p_oValues.Item("ICS_LABEL").ToString.Substring(iPosStr - 1, iPosEnd - iPosStr + 1)
                        End If
                    End If

                Case 8
                    ' Field 8 formats the caller's date with the FIELD8FDATE pattern; the
                    ' invariant culture keeps the digits and separators independent of the server
                    ' locale.
                    sReturn &= p_objDateTime.ToString(m_GetFormaDate(strArg("FIELD8FDATE").ToString), DateTimeFormatInfo.InvariantInfo)

                    'case9        
                Case 9
                    If Not p_oValues.Item("DATESIGN") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues.Item("DATESIGN").ToString) Then
                        ' DATESIGN is split on "/", and its third part is taken as the year. The
                        ' parts are rebuilt as year-month-day with single digits zero-padded (for
                        ' example "7" becomes "07") so that CDate reads them unambiguously.
                        strDateSign = p_oValues.Item("DATESIGN").ToString.Split("/"c)

                        strDate.Append(strDateSign(2))
                        strDate.Append("-")

                        ' When GetThreadLocale returns 1033, or when IMPMODE is present, the first
                        ' part is read as the month; otherwise the first part is the day.
                        If GetThreadLocale() = 1033 OrElse p_oValues.Item("IMPMODE") IsNot Nothing Then
                            If strDateSign(0).Length = 1 Then
                                strDate.Append("0")
                            End If
                            strDate.Append(strDateSign(0))
                            strDate.Append("-")

                            If strDateSign(1).Length = 1 Then
                                strDate.Append("0")
                            End If
                            strDate.Append(strDateSign(1))
                        Else
                            If strDateSign(1).Length = 1 Then
                                strDate.Append("0")
                            End If
                            strDate.Append(strDateSign(1))
                            strDate.Append("-")

                            If strDateSign(0).Length = 1 Then
                                strDate.Append("0")
                            End If
                            strDate.Append(strDateSign(0))
                        End If

                        ' The rebuilt date is parsed by CDate and reformatted with the FIELD9FDATE
                        ' pattern; an empty or missing DATESIGN adds nothing.
                        sReturn &= CDate(strDate.ToString).ToString(m_GetFormaDate(strArg("FIELD9FDATE").ToString), DateTimeFormatInfo.InvariantInfo)
                    End If

                    'case10        ,    //       champ 10 :  chiffres de la case 10 du creanC
                Case 10
                    ' Field 10 slices CNTNUMID with the FIELD10 positions and is skipped when
                    ' CNTNUMID is absent.
                    If Not p_oValues.Item("CNTNUMID") Is Nothing Then '10
                        iPosStr = CInt(strArg("FIELD10POSBEG").ToString)
                        iPosEnd = CInt(strArg("FIELD10POSEND").ToString)
                        iSizeVal = p_oValues.Item("CNTNUMID").ToString.Length

                        If iSizeVal >= iPosStr Then
                            If iSizeVal <= iPosEnd Then
                                sReturn &= p_oValues.Item("CNTNUMID").ToString.Substring(iPosStr - 1, iSizeVal - iPosStr + 1)
                            Else
                                sReturn &= p_oValues.Item("CNTNUMID").ToString.Substring(iPosStr - 1, iPosEnd - iPosStr + 1)

                            End If
                        End If
                    End If

                    'case11        ,    //       champ 11 :  sparateur 1 
                Case 11
                    ' Fields 11 to 13 append their separators verbatim, so an empty configured
                    ' value adds nothing.
                    sReturn &= strArg("FIELD11SEP").ToString

                    'case12        ,    //       champ 12 :  sparateur 2  
                Case 12
                    sReturn &= strArg("FIELD12SEP").ToString

                    'case13        ,    //       champ 13 :  sparateur 3 
                Case 13
                    sReturn &= strArg("FIELD13SEP").ToString


            End Select
        End While


        strArg = Nothing

        strDate = Nothing


        ' Returns "" when listselected contains no digits.
        Return sReturn

    End Function

    ''' <summary>
    ''' Builds the default reference from fixed parts: a two-character origin, a schema letter, a
    ''' recurrence letter, the yyMM of the given date, a creditor part, and the literal marker
    ''' $000SEQ000$. For example, with DATEMIGROPT absent, SCHEMA "0", TYPERECUR "1" and CNTNUMID
    ''' "ABC", it gives "00CR", then yyMM, then "ABC$000SEQ000$".
    ''' </summary>
    Private Function m_CalCulRumAuto(ByRef p_oValues As REQUESTDATA, ByRef p_objDateTime As DateTime) As String
        Dim strRUM As String
        strRUM = ""

        'V19-77018
        'If "++" is populated, it's newly migrated
        'Otherwise "00" which stands for newly Created
        If Not p_oValues.Item("DATEMIGROPT") Is Nothing AndAlso String.Compare(p_oValues.Item("DATEMIGROPT").ToString, "1") = 0 Then
            ' DATEMIGROPT exactly "1" gives "++"; an absent key or any other value gives "00".
            strRUM = "++"
        Else
            strRUM = "00"
        End If

        If Not p_oValues.Item("SCHEMA") Is Nothing Then ' 2' //	champ 2 :  B/C si core/b2b 
            ' SCHEMA "0" or "3" gives C, any other value gives B, and an absent key adds no
            ' letter.
            If String.Compare(p_oValues.Item("SCHEMA").ToString, "0") = 0 OrElse String.Compare(p_oValues.Item("SCHEMA").ToString, "3") = 0 Then
                strRUM &= "C"
            Else
                strRUM &= "B"
            End If
        End If

        If Not p_oValues.Item("TYPERECUR") Is Nothing Then '3' //	champ 3 :  R/P si rec/oneoff 
            ' TYPERECUR "0" gives P, any other value gives R, and an absent key adds no letter.
            If String.Compare(p_oValues.Item("TYPERECUR").ToString, "0") = 0 Then
                strRUM &= "P"
            Else
                strRUM &= "R"
            End If
        End If

        ' Year and month use the invariant culture, so they are always two ASCII digits each.
        strRUM &= p_objDateTime.ToString("yy", DateTimeFormatInfo.InvariantInfo)
        strRUM &= p_objDateTime.ToString("MM", DateTimeFormatInfo.InvariantInfo)

        ' Without CNTNUMID, the whole CREAN is appended whatever its length, and nothing is added
        ' if CREAN is also absent. With CNTNUMID, at most its first 8 characters are used, so
        ' "1234567890" contributes "12345678".
        If p_oValues.Item("CNTNUMID") Is Nothing Then '10'/	//	champ 10 : 4e case dans la creanC + le reste du crancier
            If p_oValues.Item("CREAN") IsNot Nothing Then
                strRUM &= p_oValues.Item("CREAN").ToString
            End If
        Else
            If p_oValues.Item("CNTNUMID").ToString.Length <= 8 Then
                strRUM &= p_oValues.Item("CNTNUMID").ToString
            Else
                strRUM &= p_oValues.Item("CNTNUMID").ToString.Substring(0, 8)
            End If
        End If

        ' The marker is always appended last, even when every earlier optional part is missing.
        strRUM &= "$000SEQ000$"

        Return strRUM

    End Function

#End Region

End Class
