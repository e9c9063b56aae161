' Computes a value for a request and updates the payer's BENEF row when a mandate is saved. Both
' methods send their SQL through a shared ADODB Command whose CommandText is rewritten before each
' statement. m_CalCulRum reads the entity's MDTECOMPRUM setting, caches it per entity name in
' m_HashCalculRum, and uses it to choose between m_CalCulRumAuto and m_CalCulRumPerso.
' m_UpdateBenef checks the user's MDTEMODCREABENEF row and the entity's GESTION_REGLE flags, then
' builds one UPDATE from the non-empty payer fields. SQL is built by concatenation with single
' quotes doubled, and the StringBuilder is cleared after each command so it can be reused.
Imports System.Text
Imports ADODB

Partial Public Class ImplMDTE
    Inherits BASE

    ''' <summary>
    ''' Returns the computed string and also changes p_oValues, because it always writes the
    ''' CALCULRUMAUTO key.
    ''' </summary>
    Private Function m_CalCulRum(ByRef p_oValues As REQUESTDATA, ByRef p_objDateTime As Date, ByRef p_oCmd As Command) As String

        Dim strRum As String = ""

        Dim sSQL As New StringBuilder("", 1024)
        Dim pRs As Recordset = Nothing
        ' When the request's CREAN value is not Nothing, it overrides the base entity name, so
        ' both the cache lookup and the query use the entity named in the request.
        Dim strVpName As String = If(p_oValues.Item("CREAN") Is Nothing, MyBase.Entity_Name, p_oValues.Item("CREAN").ToString())

        ' CALCULRUMAUTO is reset to an empty string on every call, whether or not the key exists,
        ' so a marker from an earlier call never carries over.
        If (Not p_oValues.ContainsKey("CALCULRUMAUTO")) Then
            p_oValues.Add("CALCULRUMAUTO", "")
        Else
            p_oValues.Item("CALCULRUMAUTO") = ""
        End If

        ' The setting is queried only once per entity name and kept in m_HashCalculRum for later
        ' calls on this object.
        If (Not m_HashCalculRum.ContainsKey(strVpName)) Then
            sSQL.Append("SELECT MDTECOMPRUM.COMPTYPE, MDTECOMPRUM.COMPVAL FROM MDTECOMPRUM WHERE MDTECOMPRUM.VPNAME = '")
            sSQL.Append(strVpName.Replace("'", "''"))
            sSQL.Append("'")

            p_oCmd.CommandText = sSQL.ToString()
            sSQL.Remove(0, sSQL.Length)
            pRs = p_oCmd.Execute()

            ' Only the first row is read. A COMPTYPE of 0, or no row at all, caches "0". A
            ' COMPTYPE of 1 caches COMPVAL, so a row (1, 'ABC') stores "ABC" and later calls for
            ' that entity pass "ABC" to m_CalCulRumPerso.
            If Not pRs.EOF() Then
                If (CInt(pRs.Fields("COMPTYPE").Value) = 0) Then
                    m_HashCalculRum.Add(strVpName, "0")
                End If
                If (CInt(pRs.Fields("COMPTYPE").Value) = 1) Then
                    m_HashCalculRum.Add(strVpName, pRs.Fields("COMPVAL").Value.ToString())
                End If
            Else
                m_HashCalculRum.Add(strVpName, "0")
            End If

            pRs.Close()
            pRs = Nothing
        End If

        ' A cached "0" selects m_CalCulRumAuto; any other cached string is handed to
        ' m_CalCulRumPerso.
        If (String.Compare(m_HashCalculRum.Item(strVpName).ToString(), "0") = 0) Then
            'CALCULRUMAUTO
            strRum = m_CalCulRumAuto(p_oValues, p_objDateTime)
        Else
            'Calcul perso
            strRum = m_CalCulRumPerso(m_HashCalculRum.Item(strVpName).ToString(), p_oValues, p_objDateTime)
            ' An empty or Nothing result from the custom path falls back to the automatic one.
            ' CALCULRUMAUTO is set to AUTO before that call, so the marker is already present in
            ' p_oValues while m_CalCulRumAuto runs and remains there for the caller.
            If String.IsNullOrEmpty(strRum) Then
                p_oValues.Item("CALCULRUMAUTO") = "AUTO"
                strRum = m_CalCulRumAuto(p_oValues, p_objDateTime)
            End If
        End If

        sSQL = Nothing
        strVpName = Nothing

        Return strRum

    End Function

    ''' <summary>
    ''' Nothing is written unless p_blnAllMod or p_blnDebtorMod is set, the user's MOD is 1, and
    ''' PAYEUR and PAYEUR_CPT_CODE are both non-empty. Bank columns are written for either flag;
    ''' address and label columns are written only with p_blnAllMod.
    ''' </summary>
    Private Sub m_UpdateBenef(ByVal p_blnAllMod As Boolean, ByVal p_blnDebtorMod As Boolean, ByRef p_oCmd As Command, ByRef p_oValues As REQUESTDATA, ByVal p_strIdMandat As String)

        Dim blnModRule As Boolean
        Dim iStatus As Integer
        Dim iModStrict As Integer
        Dim sSQL As New StringBuilder("", 1024)
        Dim pRs As Recordset = Nothing

        Dim strAdr As String = ""
        Try

            If (p_blnAllMod Or p_blnDebtorMod) Then
                'Profil de l'utilisateur
                sSQL.Append("SELECT MOD FROM MDTEMODCREABENEF WHERE VUNAME = '")
                sSQL.Append(MyBase.User_Name.Replace("'", "''"))
                sSQL.Append("'")

                p_oCmd.CommandText = sSQL.ToString()
                pRs = p_oCmd.Execute()
                sSQL.Remove(0, sSQL.Length)

                ' If the user has no row, or MOD is anything other than 1, blnModRule stays False
                ' and the whole update is skipped.
                If (Not pRs.EOF) Then
                    If (CInt(pRs.Fields("MOD").Value) = 1) Then
                        blnModRule = True
                    End If
                End If

                pRs.Close()
                pRs = Nothing

                If ((blnModRule) AndAlso _
                    (p_oValues.Item("PAYEUR") IsNot Nothing) AndAlso _
                    (Not String.IsNullOrEmpty(p_oValues.Item("PAYEUR").ToString)) AndAlso _
                     (p_oValues.Item("PAYEUR_CPT_CODE") IsNot Nothing) AndAlso _
                    (Not String.IsNullOrEmpty(p_oValues.Item("PAYEUR_CPT_CODE").ToString))) Then


                    'Tester si modif applicable
                    sSQL.Append("select VALIDTIERS,DESACTIVTIERAPMOD,MODSTRICT from GESTION_REGLE where VPNAME='")
                    sSQL.Append(MyBase.Entity_Name.Replace("'", "''"))
                    sSQL.Append("'")

                    p_oCmd.CommandText = sSQL.ToString()
                    pRs = p_oCmd.Execute()
                    sSQL.Remove(0, sSQL.Length)

                    ' MODSTRICT 1 forces iStatus to 1. Otherwise, a VALIDTIERS of 0 gives 0, and
                    ' any other VALIDTIERS copies DESACTIVTIERAPMOD. With no GESTION_REGLE row
                    ' both values stay 0, which leads to STATUS_ACTION 2 below.
                    If (Not pRs.EOF) Then
                        iModStrict = pRs.Fields("MODSTRICT").Value

                        If (iModStrict = 1) Then
                            iStatus = 1
                        Else
                            If (CInt(pRs.Fields("VALIDTIERS").Value) = 0) Then
                                iStatus = 0
                            Else
                                iStatus = pRs.Fields("DESACTIVTIERAPMOD").Value
                            End If
                        End If
                    Else
                        iStatus = 0
                        iModStrict = 0
                    End If

                    pRs.Close()
                    pRs = Nothing

                    'Maj de la table pivot indique les infos au moment de la creation du mandat
                    sSQL.Append("UPDATE BENEF SET ")
                    ' The SET list always begins with the user names and IDMANDAT, so each
                    ' optional column after it can be appended with a leading comma.
                    sSQL.Append("STATUS_VUNAME = '")
                    sSQL.Append(MyBase.User_Name.Replace("'", "''"))
                    sSQL.Append("'")
                    sSQL.Append(",STATUS_FULLVUNAME = N'")
                    sSQL.Append(MyBase.FullUser_Name.Replace("'", "''"))
                    sSQL.Append("'")
                    sSQL.Append(",IDMANDAT = ")
                    sSQL.Append(p_strIdMandat)

                    ' A change of account is detected by comparing PAYEUR_CPT_CODE_INIT with
                    ' PAYEUR_CPT_CODE, with a missing key counting as an empty string. In strict
                    ' mode a change resets VALIDTIERS to 0, and STATUS_ACTION is always 2.
                    If (iModStrict = 1) Then
                        'Mod Strict
                        If (String.Compare(If(p_oValues.Item("PAYEUR_CPT_CODE_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE_INIT").ToString()), If(p_oValues.Item("PAYEUR_CPT_CODE") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE").ToString())) <> 0) Then
                            'Modif de rib
                            sSQL.Append(",VALIDTIERS = 0")
                        End If
                        sSQL.Append(",STATUS_ACTION = 2")
                    Else
                        ' In non-strict mode, iStatus 1 together with a changed account writes
                        ' VALIDTIERS 0 and STATUS_ACTION 10002; for example, INIT "A" with current
                        ' "B" gives 10002. Equal codes, or iStatus 0, give STATUS_ACTION 2.
                        If (iStatus = 1) Then
                            'Mod positionner sur desactiv ou inactiv
                            If (String.Compare(If(p_oValues.Item("PAYEUR_CPT_CODE_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE_INIT").ToString()), If(p_oValues.Item("PAYEUR_CPT_CODE") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE").ToString())) <> 0) Then
                                'Modif de rib
                                sSQL.Append(",VALIDTIERS = 0")
                                sSQL.Append(",STATUS_ACTION = 10002")
                             Else
                                sSQL.Append(",STATUS_ACTION = 2")
                            End If
                        Else
                            sSQL.Append(",STATUS_ACTION = 2")
                        End If

                    End If

                    If (p_blnAllMod Or p_blnDebtorMod) Then
                        ' Each bank column is added only when its request value is non-empty, so
                        ' empty input leaves the stored column unchanged instead of blanking it.
                        If ((p_oValues.Item("PAYEUR_BIC_CODE") IsNot Nothing) AndAlso _
                            (Not String.IsNullOrEmpty(p_oValues.Item("PAYEUR_BIC_CODE").ToString))) Then

                            sSQL.Append(",BENEF_BIC_CODE = N'")
                            sSQL.Append(p_oValues.Item("PAYEUR_BIC_CODE").ToString.Replace("'", "''"))
                            sSQL.Append("'")

                        End If
                        If ((p_oValues.Item("PAYEUR_BANK_CNT") IsNot Nothing) AndAlso _
                            (Not String.IsNullOrEmpty(p_oValues.Item("PAYEUR_BANK_CNT").ToString))) Then

                            sSQL.Append(",BENEF_BANK_COUNTRY = N'")
                            sSQL.Append(p_oValues.Item("PAYEUR_BANK_CNT").ToString.Replace("'", "''"))
                            sSQL.Append("'")

                        End If
                        If ((p_oValues.Item("PAYEUR_CPT_CODE") IsNot Nothing) AndAlso _
                            (Not String.IsNullOrEmpty(p_oValues.Item("PAYEUR_CPT_CODE").ToString))) Then

                            sSQL.Append(",BENEF_RIB = N'")
                            sSQL.Append(p_oValues.Item("PAYEUR_CPT_CODE").ToString.Replace("'", "''"))
                            sSQL.Append("'")

                        End If

                    End If

                    ' Address, post code, town, country and label are written only in
                    ' full-modification mode, and empty values are skipped in the same way.
                    If (p_blnAllMod) Then

                        If ((p_oValues.Item("PAYEUR_ADR1") IsNot Nothing) AndAlso _
                            (Not String.IsNullOrEmpty(p_oValues.Item("PAYEUR_ADR1").ToString))) Then

                            strAdr = p_oValues.Item("PAYEUR_ADR1").ToString
                        End If
                        If (strAdr <> "") Then

                            sSQL.Append(",BENEF_ADDRESS = N'")
                            sSQL.Append(strAdr.Replace("'", "''"))
                            sSQL.Append("'")

                        End If

                        If ((p_oValues.Item("PAYEUR_CPT") IsNot Nothing) AndAlso _
                           (Not String.IsNullOrEmpty(p_oValues.Item("PAYEUR_CPT").ToString))) Then

                            sSQL.Append(",BENEF_POST_CODE = N'")
                            sSQL.Append(p_oValues.Item("PAYEUR_CPT").ToString.Replace("'", "''"))
                            sSQL.Append("'")

                        End If

                        If ((p_oValues.Item("PAYEUR_CITY") IsNot Nothing) AndAlso _
                           (Not String.IsNullOrEmpty(p_oValues.Item("PAYEUR_CITY").ToString))) Then

                            sSQL.Append(",BENEF_TOWN = N'")
                            sSQL.Append(p_oValues.Item("PAYEUR_CITY").ToString.Replace("'", "''"))
                            sSQL.Append("'")

                        End If

                        If ((p_oValues.Item("PAYEUR_CNT") IsNot Nothing) AndAlso _
                           (Not String.IsNullOrEmpty(p_oValues.Item("PAYEUR_CNT").ToString))) Then

                            sSQL.Append(",BENEF_COUNTRY = N'")
                            sSQL.Append(p_oValues.Item("PAYEUR_CNT").ToString.Replace("'", "''"))
                            sSQL.Append("'")

                        End If

                        If ((p_oValues.Item("PAYEUR_NAME") IsNot Nothing) AndAlso _
                          (Not String.IsNullOrEmpty(p_oValues.Item("PAYEUR_NAME").ToString))) Then

                            sSQL.Append(",BENEF_LABEL = N'")
                            sSQL.Append(p_oValues.Item("PAYEUR_NAME").ToString.Replace("'", "''"))
                            sSQL.Append("'")

                        End If

                    End If

                    ' The row is matched on both payer name and entity. N'...' literals carry the
                    ' payer name as Unicode text.
                    sSQL.Append(" WHERE BENEF_NAME =N'")
                    sSQL.Append(p_oValues.Item("PAYEUR").ToString.Replace("'", "''"))
                    sSQL.Append("'")
                    sSQL.Append(" AND VPNAME = '")
                    sSQL.Append(MyBase.Entity_Name.Replace("'", "''"))
                    sSQL.Append("'")

                    p_oCmd.CommandText = sSQL.ToString()
                    sSQL.Remove(0, sSQL.Length)
                    ' adExecuteNoRecords tells ADO that the UPDATE returns no rows, so no
                    ' recordset is built.
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                End If
            End If
        Catch objException As Exception
            ' On any failure, the recordset variable is passed to FreeDbContext and the error is
            ' raised again with code [61033]. The stack trace is added inside an HTML comment only
            ' while WriteStackTrace is False. Setting it to True means later failures on this
            ' object report the message alone.
            Call FreeDbContext(pRs, Nothing, Nothing, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61033]" + objException.Message + "<!--" + objException.StackTrace + "-->")
            Else
                RaiseComException("[61033]" + objException.Message)
            End If
        Finally
            strAdr = Nothing
            sSQL = Nothing
        End Try


    End Sub


End Class
