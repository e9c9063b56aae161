' Decides a mandate's status code from a lifecycle table configured per entity, and writes XML
' fragments for the success and reject reports of a mandate import. m_GetStatusFromCycle runs one
' query on the caller's ADODB command and reads only the first lifecycle row. It checks an
' activation rule and then a signature rule, and returns "0", "1" or "6". Each report method
' appends one self-contained <mandat><item> fragment to a StreamWriter opened by the caller, with
' a row class that alternates with the item number; the reject variants also increment the
' caller's reject counter. Every error handler here shares the WriteStackTrace flag, so only the
' first error raised carries a stack trace.
Imports ADODB
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Imports System.Runtime.InteropServices
Imports System.Web

Imports VB = Microsoft.VisualBasic
Partial Public Class ImplMDTE
    Inherits BASE

#Region "Méthodes Privées"

    ''' <summary>
    ''' Récupérer le status du mandat en fonction du cycle de vie paramétré et des modifications du débiteur
    ''' </summary>
    ''' <param name="p_oCmd">object ADODB.Command</param>
    ''' <param name="p_strIdIcs">Identifiant ICS</param>
    ''' <param name="p_strAction">l'action de création</param>
    ''' <param name="p_iShemaSDD">schéma Core ou B2B</param>
    ''' <param name="p_iMandatType">type mandat papier ou électronique</param>
    ''' <param name="p_iMode">mode de création (avec ou sans numérisation)</param>
    ''' <param name="p_iTypePrel">type de prélèvement FRST ou RCUR</param>
    ''' <param name="p_strCodeBenefInit">Code du débiteur avant modification</param>
    ''' <param name="p_strNameBenefInit">Nom du débiteur avant modification</param>
    ''' <param name="p_strBankBenefInit">Banque du débiteur avant modification</param>
    ''' <param name="p_strRibBenefInit">RIB du débiteur avant modification</param>
    ''' <param name="p_strIdContratInit">Contrat du débiteur avant modification</param>
    ''' <param name="p_strCodeBenef">Code du débiteur</param>
    ''' <param name="p_strNameBenef">Nom du débiteur</param>
    ''' <param name="p_strBankBenef">Banque du débiteur</param>
    ''' <param name="p_strRibBenef">RIB du débiteur</param>
    ''' <param name="p_strIdContrat">Contrat du débiteur</param>
    ''' <returns>string : status du mandat</returns>
    Private Function m_GetStatusFromCycle(ByRef p_oCmd As ADODB.Command, p_strIdIcs As String, _
                                          p_strAction As String, p_iShemaSDD As Integer, p_iMandatType As Integer, _
                                          p_iMode As Integer, p_iTypePrel As Integer, _
                                          p_strCodeBenefInit As String, p_strNameBenefInit As String, p_strBankBenefInit As String, p_strRibBenefInit As String, p_strIdContratInit As String, _
                                          p_strCodeBenef As String, p_strNameBenef As String, p_strBankBenef As String, p_strRibBenef As String, p_strIdContrat As String) As String
        Dim m_strSqlQuery As New StringBuilder("", 256)
        Dim m_oRs As ADODB.Recordset = Nothing

        ' This is the value returned when no branch below assigns a status.
        Dim strMandatStatus As String = "0"

        Try

            ' Two SELECTs are unioned: the row configured for this ICS and the entity's default
            ' row (IDICS NULL, returned as IDICS 0). Only the first row is read, so the ORDER BY
            ' decides which configuration applies.
            m_strSqlQuery.Append("SELECT IDICS,ACTIV_ZONE,ACTIV_SCHEMA,ACTIV_SRC,ACTIV_MODE,ACTIV_TYPE,ACTIV_NAME_DEB,ACTIV_ACC_DEB,ACTIV_BANK_DEB,ACTIV_ID_CNT,SIGN_ZONE,SIGN_SCHEMA,SIGN_SRC,SIGN_MODE,SIGN_TYPE,SIGN_NAME_DEB,SIGN_ACC_DEB,SIGN_BANK_DEB,SIGN_ID_CNT FROM MDTECYCLEVIE WHERE VPNAME = '")
            ' Entity_Name is embedded as a SQL literal, so its single quotes are doubled. Without
            ' this, a name such as O'Brien would end the literal early and break the statement.
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            m_strSqlQuery.Append("' AND IDICS = ")
            ' Parsing to Long and back means only a number reaches the SQL text. A non-numeric or
            ' empty id throws FormatException, which lands in the Catch and is raised as [61028].
            m_strSqlQuery.Append(Long.Parse(p_strIdIcs).ToString)
            m_strSqlQuery.Append(" UNION ")
            m_strSqlQuery.Append("SELECT 0 AS IDICS,ACTIV_ZONE,ACTIV_SCHEMA,ACTIV_SRC,ACTIV_MODE,ACTIV_TYPE,ACTIV_NAME_DEB,ACTIV_ACC_DEB,ACTIV_BANK_DEB,ACTIV_ID_CNT,SIGN_ZONE,SIGN_SCHEMA,SIGN_SRC,SIGN_MODE,SIGN_TYPE,SIGN_NAME_DEB,SIGN_ACC_DEB,SIGN_BANK_DEB,SIGN_ID_CNT FROM MDTECYCLEVIE WHERE VPNAME = '")
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            m_strSqlQuery.Append("' AND IDICS IS NULL ")
            ' With DESC, an ICS row with a positive id (for example 42) sorts ahead of the default
            ' row's 0, so the specific configuration overrides the default. When no specific row
            ' exists, the default row is used.
            m_strSqlQuery.Append(" ORDER BY IDICS DESC ")
            p_oCmd.CommandText = m_strSqlQuery.ToString
            m_oRs = p_oCmd.Execute

            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)

            ' When the entity has no lifecycle row at all, the result depends only on
            ' Validating_Privilege (see the Else branch).
            If Not m_oRs.EOF Then
                ' In the creation path, the debtor's before and after values are ignored; only the
                ' four criteria are matched.
                If String.Compare(p_strAction, "CREA") = 0 Then
                    ' The activation rule applies only when ACTIV_ZONE reads "1". In every
                    ' criterion, a configured value of 2 matches any input; any other value must
                    ' equal the argument. For example, ACTIV_SCHEMA 2 accepts either scheme, while
                    ' ACTIV_SCHEMA 1 accepts only p_iShemaSDD = 1. When a zone is "1", its
                    ' criteria columns must be non-null, because CInt on DBNull throws and ends in
                    ' [61028].
                    If String.Compare(m_oRs.Fields("ACTIV_ZONE").Value.ToString, "1") = 0 Then
                        If (CInt(m_oRs.Fields("ACTIV_SCHEMA").Value) = 2 OrElse CInt(m_oRs.Fields("ACTIV_SCHEMA").Value) = p_iShemaSDD) _
                                        AndAlso (CInt(m_oRs.Fields("ACTIV_SRC").Value) = 2 OrElse CInt(m_oRs.Fields("ACTIV_SRC").Value) = p_iMandatType) _
                                        AndAlso (CInt(m_oRs.Fields("ACTIV_MODE").Value) = 2 OrElse CInt(m_oRs.Fields("ACTIV_MODE").Value) = p_iMode) _
                                        AndAlso (CInt(m_oRs.Fields("ACTIV_TYPE").Value) = 2 OrElse CInt(m_oRs.Fields("ACTIV_TYPE").Value) = p_iTypePrel) Then
                            ' Once activation has matched, a matching signature rule raises the
                            ' result to "6"; otherwise the activation match gives "0".
                            If String.Compare(m_oRs.Fields("SIGN_ZONE").Value.ToString, "1") = 0 Then
                                If (CInt(m_oRs.Fields("SIGN_SCHEMA").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_SCHEMA").Value) = p_iShemaSDD) _
                                                AndAlso (CInt(m_oRs.Fields("SIGN_SRC").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_SRC").Value) = p_iMandatType) _
                                                AndAlso (CInt(m_oRs.Fields("SIGN_MODE").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_MODE").Value) = p_iMode) _
                                                AndAlso (CInt(m_oRs.Fields("SIGN_TYPE").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_TYPE").Value) = p_iTypePrel) Then
                                    strMandatStatus = "6"
                                    Exit Try
                                End If
                            End If
                            strMandatStatus = "0"
                            Exit Try
                        End If
                    End If
                    ' Reached when the activation zone is off or its criteria did not match. A
                    ' matching signature rule gives "6"; anything else gives "1".
                    If String.Compare(m_oRs.Fields("SIGN_ZONE").Value.ToString, "1") = 0 Then
                        If (CInt(m_oRs.Fields("SIGN_SCHEMA").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_SCHEMA").Value) = p_iShemaSDD) _
                                        AndAlso (CInt(m_oRs.Fields("SIGN_SRC").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_SRC").Value) = p_iMandatType) _
                                        AndAlso (CInt(m_oRs.Fields("SIGN_MODE").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_MODE").Value) = p_iMode) _
                                        AndAlso (CInt(m_oRs.Fields("SIGN_TYPE").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_TYPE").Value) = p_iTypePrel) Then
                            strMandatStatus = "6"
                            Exit Try
                        End If
                    End If
                    strMandatStatus = "1"

                ElseIf String.Compare(p_strAction, "CREA") <> 0 Then
                    ' The modification path uses the same criteria matching. In addition, the
                    ' rules look at which debtor fields changed between the *Init arguments and
                    ' the new values.
                    If String.Compare(m_oRs.Fields("ACTIV_ZONE").Value.ToString, "1") = 0 Then
                        If (CInt(m_oRs.Fields("ACTIV_SCHEMA").Value) = 2 OrElse CInt(m_oRs.Fields("ACTIV_SCHEMA").Value) = p_iShemaSDD) _
                                        AndAlso (CInt(m_oRs.Fields("ACTIV_SRC").Value) = 2 OrElse CInt(m_oRs.Fields("ACTIV_SRC").Value) = p_iMandatType) _
                                        AndAlso (CInt(m_oRs.Fields("ACTIV_MODE").Value) = 2 OrElse CInt(m_oRs.Fields("ACTIV_MODE").Value) = p_iMode) _
                                        AndAlso (CInt(m_oRs.Fields("ACTIV_TYPE").Value) = 2 OrElse CInt(m_oRs.Fields("ACTIV_TYPE").Value) = p_iTypePrel) Then
                            ' A non-null ACTIV_NAME_DEB, ACTIV_BANK_DEB, ACTIV_ACC_DEB or
                            ' ACTIV_ID_CNT column marks that field as watched, and the rule fires
                            ' if any watched field differs (case-sensitive String.Compare). Code
                            ' and name are compared as one "code - name" string. So "C1 - Dupont"
                            ' against "C1 - Durand" counts as a change, and so does a change of
                            ' code alone.
                            If (m_oRs.Fields("ACTIV_NAME_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strCodeBenefInit & " - " & p_strNameBenefInit, p_strCodeBenef & " - " & p_strNameBenef) <> 0) _
                               OrElse (m_oRs.Fields("ACTIV_BANK_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strBankBenefInit, p_strBankBenef) <> 0) _
                               OrElse (m_oRs.Fields("ACTIV_ACC_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strRibBenefInit, p_strRibBenef) <> 0) _
                               OrElse (m_oRs.Fields("ACTIV_ID_CNT").Value IsNot DBNull.Value AndAlso String.Compare(p_strIdContratInit, p_strIdContrat) <> 0) Then
                                ' After a watched change, the signature rule gives "6" only if its
                                ' own criteria match and at least one field watched by the SIGN_*
                                ' columns also changed. Otherwise the result is "0".
                                If String.Compare(m_oRs.Fields("SIGN_ZONE").Value.ToString, "1") = 0 Then
                                    If (CInt(m_oRs.Fields("SIGN_SCHEMA").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_SCHEMA").Value) = p_iShemaSDD) _
                                                    AndAlso (CInt(m_oRs.Fields("SIGN_SRC").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_SRC").Value) = p_iMandatType) _
                                                    AndAlso (CInt(m_oRs.Fields("SIGN_MODE").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_MODE").Value) = p_iMode) _
                                                    AndAlso (CInt(m_oRs.Fields("SIGN_TYPE").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_TYPE").Value) = p_iTypePrel) _
                                                    AndAlso ((m_oRs.Fields("SIGN_NAME_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strCodeBenefInit & " - " & p_strNameBenefInit, p_strCodeBenef & " - " & p_strNameBenef) <> 0) _
                                                             OrElse (m_oRs.Fields("SIGN_BANK_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strBankBenefInit, p_strBankBenef) <> 0) _
                                                             OrElse (m_oRs.Fields("SIGN_ACC_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strRibBenefInit, p_strRibBenef) <> 0) _
                                                             OrElse (m_oRs.Fields("SIGN_ID_CNT").Value IsNot DBNull.Value AndAlso String.Compare(p_strIdContratInit, p_strIdContrat) <> 0)) Then
                                        strMandatStatus = "6"
                                        Exit Try
                                    End If
                                End If
                                strMandatStatus = "0"
                                Exit Try
                            End If
                            ' Activation matched but none of its watched fields changed. The
                            ' signature rule can still give "6" if a field watched only by SIGN_*
                            ' columns changed.
                            If String.Compare(m_oRs.Fields("SIGN_ZONE").Value.ToString, "1") = 0 Then
                                If (CInt(m_oRs.Fields("SIGN_SCHEMA").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_SCHEMA").Value) = p_iShemaSDD) _
                                                AndAlso (CInt(m_oRs.Fields("SIGN_SRC").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_SRC").Value) = p_iMandatType) _
                                                AndAlso (CInt(m_oRs.Fields("SIGN_MODE").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_MODE").Value) = p_iMode) _
                                                AndAlso (CInt(m_oRs.Fields("SIGN_TYPE").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_TYPE").Value) = p_iTypePrel) _
                                                AndAlso ((m_oRs.Fields("SIGN_NAME_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strCodeBenefInit & " - " & p_strNameBenefInit, p_strCodeBenef & " - " & p_strNameBenef) <> 0) _
                                                         OrElse (m_oRs.Fields("SIGN_BANK_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strBankBenefInit, p_strBankBenef) <> 0) _
                                                         OrElse (m_oRs.Fields("SIGN_ACC_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strRibBenefInit, p_strRibBenef) <> 0) _
                                                         OrElse (m_oRs.Fields("SIGN_ID_CNT").Value IsNot DBNull.Value AndAlso String.Compare(p_strIdContratInit, p_strIdContrat) <> 0)) Then
                                    strMandatStatus = "6"
                                    Exit Try
                                End If
                            End If
                            ' Failing that, the result follows Validating_Privilege, the same rule
                            ' that applies when no lifecycle row exists.
                            If Validating_Privilege = True Then
                                strMandatStatus = "1"
                            Else
                                strMandatStatus = "0"
                            End If
                            Exit Try
                        End If
                    End If
                    ' In a modification where the activation zone is off or does not match, a
                    ' signature match with a watched change gives "6"; anything else gives "1".
                    If String.Compare(m_oRs.Fields("SIGN_ZONE").Value.ToString, "1") = 0 Then
                        If (CInt(m_oRs.Fields("SIGN_SCHEMA").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_SCHEMA").Value) = p_iShemaSDD) _
                                        AndAlso (CInt(m_oRs.Fields("SIGN_SRC").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_SRC").Value) = p_iMandatType) _
                                        AndAlso (CInt(m_oRs.Fields("SIGN_MODE").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_MODE").Value) = p_iMode) _
                                        AndAlso (CInt(m_oRs.Fields("SIGN_TYPE").Value) = 2 OrElse CInt(m_oRs.Fields("SIGN_TYPE").Value) = p_iTypePrel) _
                                        AndAlso ((m_oRs.Fields("SIGN_NAME_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strCodeBenefInit & " - " & p_strNameBenefInit, p_strCodeBenef & " - " & p_strNameBenef) <> 0) _
                                                    OrElse (m_oRs.Fields("SIGN_BANK_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strBankBenefInit, p_strBankBenef) <> 0) _
                                                    OrElse (m_oRs.Fields("SIGN_ACC_DEB").Value IsNot DBNull.Value AndAlso String.Compare(p_strRibBenefInit, p_strRibBenef) <> 0) _
                                                    OrElse (m_oRs.Fields("SIGN_ID_CNT").Value IsNot DBNull.Value AndAlso String.Compare(p_strIdContratInit, p_strIdContrat) <> 0)) Then
                            strMandatStatus = "6"
                            Exit Try
                        End If
                    End If
                    strMandatStatus = "1"
                End If
            Else
                If Validating_Privilege = True Then
                    strMandatStatus = "1"
                Else
                    strMandatStatus = "0"
                End If
            End If

            ' This Close covers the normal path. The Finally closes the recordset again only if it
            ' is still open, as after Exit Try or an exception.
            m_oRs.Close()
            m_oRs = Nothing

        Catch ex As Exception
            Call FreeDbContext(m_oRs, Nothing, Nothing, 0)
            ' The flag is shared by every handler in this file. The first error includes its stack
            ' trace inside an XML comment, and because the flag then stays set, later errors carry
            ' only the message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[61028]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[61028]" & ex.Message)
            End If
        Finally
            If m_oRs IsNot Nothing AndAlso m_oRs.State = ObjectStateEnum.adStateOpen Then
                m_oRs.Close()
            End If
            m_oRs = Nothing
            m_strSqlQuery = Nothing
        End Try
        ' Also reached after Exit Try, in which case it returns the value set by the branch that
        ' exited.
        Return strMandatStatus
    End Function

    ''' <summary>
    ''' Mise en forme d'un mandat pour le rapport XML des mandats/demandes Envoyés
    ''' </summary>
    ''' <param name="p_hashMandatVal">Table de hachage des données</param>
    ''' <param name="p_hwdRptFile">Fichier de rapport xml des mandats créés</param>
    ''' <param name="p_intI">Le numero de la demande dans le fichier XML</param>
    ''' <param name="p_iMode">mode 0 création 1 modif </param>
    Private Sub m_GenXmlRptMandatSuccess(ByRef p_hashMandatVal As Hashtable, ByRef p_hwdRptFile As StreamWriter, ByVal p_intI As Integer, Optional ByVal p_iMode As Integer = 0)

        Try

            ' Passing Nothing as the writer makes the call do nothing, so success reporting can be
            ' skipped.
            If p_hwdRptFile Is Nothing Then Exit Sub
            ' Each call writes one complete fragment, with no XML declaration or root element.
            ' p_iMode goes into attribute m and the item number into attribute r.
            p_hwdRptFile.WriteLine("<mandat m=""{0}""><item r=""{1}"">", p_iMode.ToString, p_intI.ToString)

            ' The row class alternates with the item number: item 4 gets clsRqLstLight and item 5
            ' gets clsRqLst.
            If (p_intI Mod 2 = 0) Then
                p_hwdRptFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptFile.WriteLine("<class>clsRqLst</class>")
            End If

            ' A Hashtable returns Nothing for a missing key, and ToString on Nothing throws, so
            ' every key read here must be present. A missing key ends in [61018] after part of the
            ' fragment has already been written.
            p_hwdRptFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", p_hashMandatVal("REFERENCE").ToString)
            ' The ICS is rebuilt by concatenating its four parts with no separator.
            p_hwdRptFile.WriteLine("<m_ics><![CDATA[{0}{1}{2}{3}]]></m_ics>", p_hashMandatVal("COUNTRY").ToString, p_hashMandatVal("KEYCTRL").ToString, p_hashMandatVal("CODE").ToString, p_hashMandatVal("IDCREAN").ToString)
            p_hwdRptFile.WriteLine("<m_paye><![CDATA[{0}]]></m_paye>", p_hashMandatVal("PAYE").ToString)
            p_hwdRptFile.WriteLine("<m_payeur><![CDATA[{0}-{1}]]></m_payeur>", p_hashMandatVal("BENEF_NAME").ToString, p_hashMandatVal("BENEF_LABEL").ToString)
            ' These three values are written without CDATA, so they must not contain XML markup
            ' characters such as < or &.
            p_hwdRptFile.WriteLine("<m_schema>{0}</m_schema>", p_hashMandatVal("SCHEMASDD").ToString)
            p_hwdRptFile.WriteLine("<m_recur>{0}</m_recur>", p_hashMandatVal("RECURRENCE").ToString)
            p_hwdRptFile.WriteLine("<m_type>{0}</m_type>", p_hashMandatVal("DATE_MIGR_FLAG").ToString)
            p_hwdRptFile.WriteLine("</item></mandat>")

        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61018]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61018]" & ex.Message)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' mise en forme du rapport XML des demandes/mandats rejetés
    ''' </summary>
    Private Sub m_MandatRptRej(ByRef p_objXPathNav As XPathNavigator, ByRef p_hwdRptRejectFile As StreamWriter, ByVal p_intI As Integer, ByVal p_strMotif As String, ByVal p_strErrDesc As String, ByRef p_iNbOfRej As Integer)

        Try

            ' This writer has no Nothing check, so a missing writer throws and is raised as
            ' [61017]. p_strMotif goes into attribute m and the item number into r.
            p_hwdRptRejectFile.WriteLine("<mandat><item m=""{0}"" r=""{1}"">", p_strMotif.ToString, p_intI.ToString)

            ' The error text is wrapped in CDATA so it may contain markup characters. A Nothing
            ' description throws on ToString.
            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString)
            If (p_intI Mod 2 = 0) Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If
            ' The reference and ICS parts are read from the import XML through the navigator
            ' instead of a hashtable. The ICS parts are concatenated with no separator, as in the
            ' success report.
            p_hwdRptRejectFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", GetTagValue("//mandate_list/mandate/key/rum", p_objXPathNav, Nothing))
            p_hwdRptRejectFile.WriteLine("<m_ics><![CDATA[{0}{1}{2}{3}]]></m_ics>", GetTagValue("//mandate_list/mandate/key/ics/country", p_objXPathNav, Nothing), GetTagValue("//mandate_list/mandate/key/ics/key", p_objXPathNav, Nothing), GetTagValue("//mandate_list/mandate/key/ics/business_code", p_objXPathNav, Nothing), GetTagValue("//mandate_list/mandate/key/ics/id_ics", p_objXPathNav, Nothing))
            p_hwdRptRejectFile.WriteLine("</item></mandat>")
            ' The counter is incremented only after the whole fragment is written. A failure
            ' partway through leaves the count unchanged, even though part of a fragment may
            ' already be in the file.
            p_iNbOfRej += 1
        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61017]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61017]" & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' mise en forme du rapport XML des demandes/mandats rejetés
    ''' </summary>
    Private Sub m_MandatRptRej(ByRef p_oHashMandatValue As Hashtable, ByRef p_hwdRptRejectFile As StreamWriter, ByVal p_intI As Integer, ByVal p_strMotif As String, ByVal p_strErrDesc As String, ByRef p_iNbOfRej As Integer)

        Try

            ' Same layout as the XPath overload, but the key values come from the hashtable and
            ' errors are raised as [61015].
            p_hwdRptRejectFile.WriteLine("<mandat><item m=""{0}"" r=""{1}"">", p_strMotif.ToString, p_intI.ToString)

            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString)
            If (p_intI Mod 2 = 0) Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If
            ' As in the success writer, a missing REFERENCE, COUNTRY, KEYCTRL, CODE or IDCREAN key
            ' throws on ToString, leaving a partial fragment in the file.
            p_hwdRptRejectFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", p_oHashMandatValue("REFERENCE").ToString)
            p_hwdRptRejectFile.WriteLine("<m_ics><![CDATA[{0}{1}{2}{3}]]></m_ics>", p_oHashMandatValue("COUNTRY").ToString, p_oHashMandatValue("KEYCTRL").ToString, p_oHashMandatValue("CODE").ToString, p_oHashMandatValue("IDCREAN").ToString)
            p_hwdRptRejectFile.WriteLine("</item></mandat>")
            ' Incremented last, as in the other overload, so a failed write is not counted as a
            ' reject.
            p_iNbOfRej += 1
        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61015]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61015]" & ex.Message)
            End If
        End Try

    End Sub

#End Region

End Class
