' Validates one imported mandate record, normalises its coded values and decides whether it
' creates a new mandate or modifies an existing one. m_CtrlMandat first resolves the creditor
' identifier (ICS) from the record, then checks each field in a fixed order, rewriting text codes
' in the shared hashtable into the numeric strings the later steps compare against. Queries run
' through the caller's ADODB command and are built in one StringBuilder that is emptied after each
' query. Every rejection goes through m_MandatRptRej and the function returns False; only an
' unexpected exception escapes, raised as a COM error.
Imports ADODB
Imports System.IO
Imports System.Data.OleDb
Imports System.Text
Imports COMMONPAY
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports Sage.Eb.Mandate.Sign

Partial Public Class ImplMDTE
    Inherits BASE

#Region "Private Function"
    '/********************************************************************************/
    '/* To controle fields that come from Record Mandat                              */
    '/********************************************************************************/
    Private Function m_CtrlMandat(ByRef p_oHashMandatValue As Hashtable, _
                                  ByRef p_hwdRptRejectFile As StreamWriter, _
                                  ByVal p_intI As Integer, _
                                  ByRef p_oCmd As ADODB.Command, _
                                  ByRef p_iMode As Integer, _
                                  ByRef p_iNbOfRej As Integer, _
                                  ByVal p_blnCheckIcsKey As Boolean, _
                                  ByRef p_oHashOptImp As Hashtable, _
                                  ByVal p_strKeyOptImp As String, _
                                  ByVal p_blnTestOptImp As Boolean, _
                                  ByVal p_iMigrate As Boolean) As Boolean
        ' True only once every check has passed; each Exit Try or early Return leaves it False,
        ' which is what the caller receives.
        Dim blnRet As Boolean
        Dim strValue As String
        ' Set when the mandate reference must be generated by m_CalCulRum instead of taken from
        ' the file, driven by the DBABSRUM and DBPRESRUM import options.
        Dim blnTestGeneratOptImport As Boolean
        ' One builder is shared by all queries; each query removes its text after use so the next
        ' Append starts from an empty buffer.
        Dim oSRequest As New StringBuilder("", 256)
        Dim oRs As ADODB.Recordset = Nothing
        ' Becomes True when the ICS row joins an electronic-signature row with a SERVERID; later
        ' it makes payer email and telephone mandatory.
        Dim blnisTypeMd As Boolean

        blnRet = False
        blnTestGeneratOptImport = False
        blnisTypeMd = False
        Try
            '-------------------------------------------------------------------------------
            '--Controler que IDS existe: ics key= COUNTRY+KEYCTRL+CODE+CREAN-----------------
            oSRequest.Append("SELECT ICS.IDICS, MDTESIGNELECT.SERVERID ")
            ' The LEFT OUTER JOIN keeps the ICS row even when no signature setup exists, in which
            ' case SERVERID comes back as DBNull.
            oSRequest.Append("FROM ICS ")
            oSRequest.Append("LEFT OUTER JOIN MDTESIGNELECT ")
            ' A signature row matches when it is tied to this ICS or has no IDICS at all, so an
            ' entity-wide setup applies to every ICS of the same VPNAME.
            oSRequest.Append("ON (ICS.IDICS = MDTESIGNELECT.IDICS OR MDTESIGNELECT.IDICS IS NULL) ")
            oSRequest.Append("AND ICS.VPNAME = MDTESIGNELECT.VPNAME ")
            oSRequest.Append("WHERE ICS.CREAN = N'")
            ' Single quotes are doubled so that a value such as A'B becomes A''B inside the N'...'
            ' literal; Entity_Name is appended unchanged.
            oSRequest.Append(p_oHashMandatValue("PAYE").ToString().Replace("'", "''"))
            oSRequest.Append("' AND ICS.COUNTRY = N'")
            oSRequest.Append(p_oHashMandatValue("COUNTRY").ToString().Replace("'", "''"))
            oSRequest.Append("' AND ICS.KEYCTRL = N'")
            oSRequest.Append(p_oHashMandatValue("KEYCTRL").ToString().Replace("'", "''"))
            oSRequest.Append("' AND CODE = N'")
            oSRequest.Append(Convert.ToString(p_oHashMandatValue("CODE")).Replace("'", "''"))
            oSRequest.Append("' AND ICS.IDCREAN = N'")
            oSRequest.Append(p_oHashMandatValue("IDCREAN").ToString().Replace("'", "''"))
            oSRequest.Append("' AND ICS.VPNAME = '")
            oSRequest.Append(Entity_Name)
            oSRequest.Append("'")
            Try
                ' A failed query is reported as a reject with the driver message, and the function
                ' returns False rather than raising, unlike the outer Catch.
                p_oCmd.CommandText = oSRequest.ToString()
                oRs = p_oCmd.Execute()
                oSRequest.Remove(0, oSRequest.Length)
            Catch ex As Exception
                m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)
                FreeDbContext(oRs, Nothing, Nothing, 0)
                Return blnRet
            End Try

            'Check if exists ICS key
            If oRs.EOF Then
                m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR35", "", p_iNbOfRej)
                FreeDbContext(oRs, Nothing, Nothing, 0)
                Exit Try
            End If

            'Put IDICS value in Hash
            p_oHashMandatValue("IDICS") = oRs.Fields("IDICS").Value.ToString()

            'Boolean to test if SIS 2.X
            If oRs.Fields("SERVERID").Value IsNot System.DBNull.Value Then
                blnisTypeMd = True
            End If

            oRs.Close()
            oRs = Nothing

            '-------------------------------------------------------------------------------
            'Check mandatory fields: DBK/REFERENCE-------------------------------------------
            strValue = p_oHashMandatValue("KEY/REFERENCE").ToString()
            ' An empty key reference is accepted only when import options are being tested and
            ' DBABSRUM equals "1"; OrElse stops the option lookup from running when
            ' p_blnTestOptImp is False.
            If String.IsNullOrEmpty(strValue) Then
                If Not p_blnTestOptImp OrElse String.Compare(m_GetOptImpElement("DBABSRUM", p_oHashOptImp(p_strKeyOptImp).ToString()), "1") <> 0 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR9", "(key)", p_iNbOfRej)
                    Exit Try
                End If
            End If

            'Check mandatory fields: DBK/TYPEMODIF-------------------------------------------
            strValue = p_oHashMandatValue("KEY/TYPEMODIF").ToString()
            ' An empty modification type defaults to FREE; any other value must match FREE, DEBTOR
            ' or CREDITOR exactly, since String.Compare is case-sensitive here.
            If String.IsNullOrEmpty(strValue) Then
                p_oHashMandatValue("KEY/TYPEMODIF") = "FREE"
            Else
                If String.Compare(p_oHashMandatValue("KEY/TYPEMODIF").ToString(), "FREE") <> 0 AndAlso String.Compare(p_oHashMandatValue("KEY/TYPEMODIF").ToString(), "DEBTOR") <> 0 AndAlso String.Compare(p_oHashMandatValue("KEY/TYPEMODIF").ToString(), "CREDITOR") <> 0 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR34", "", p_iNbOfRej)
                    Exit Try
                End If
            End If

            'Check mandatory fields: REFERENCE-------------------------------------------
            strValue = p_oHashMandatValue("REFERENCE").ToString()
            ' An empty reference is allowed only when DBABSRUM is "1", and then the reference is
            ' generated; otherwise the record is rejected.
            If String.IsNullOrEmpty(strValue) Then
                If p_blnTestOptImp AndAlso String.Compare(m_GetOptImpElement("DBABSRUM", p_oHashOptImp(p_strKeyOptImp).ToString()), "1") = 0 Then
                    blnTestGeneratOptImport = True
                Else
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR9", "", p_iNbOfRej)
                    Exit Try
                End If
            Else
                ' When DBPRESRUM is "0" a supplied reference is ignored and regenerated, so its
                ' length is not checked; otherwise it may hold at most 35 characters.
                If p_blnTestOptImp AndAlso String.Compare(m_GetOptImpElement("DBPRESRUM", p_oHashOptImp(p_strKeyOptImp).ToString()), "0") = 0 Then
                    blnTestGeneratOptImport = True
                Else
                    If strValue.Length > 35 Then
                        m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR8", "", p_iNbOfRej)
                        Exit Try
                    End If
                End If
            End If

            'Check mandatory fields: SCHEMASDD-------------------------------------------
            strValue = p_oHashMandatValue("SCHEMASDD").ToString()
            ' The scheme is stored as a numeric string: empty or CORE gives "0", B2B gives "1",
            ' COR1 gives "3"; these values feed m_GetStatusFromCycle through CInt.
            If String.IsNullOrEmpty(strValue) Then
                p_oHashMandatValue("SCHEMASDD") = "0"
            Else
                If String.Compare(p_oHashMandatValue("SCHEMASDD").ToString(), "CORE") = 0 Then
                    p_oHashMandatValue("SCHEMASDD") = "0"
                Else
                    If String.Compare(p_oHashMandatValue("SCHEMASDD").ToString(), "B2B") = 0 Then
                        p_oHashMandatValue("SCHEMASDD") = "1"
                    Else
                        If String.Compare(p_oHashMandatValue("SCHEMASDD").ToString(), "COR1") = 0 Then
                            p_oHashMandatValue("SCHEMASDD") = "3"
                        Else
                            m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR17", "", p_iNbOfRej)
                            Exit Try
                        End If
                    End If
                End If
            End If

            'Check mandatory fields: ENTITY
            strValue = p_oHashMandatValue("PAYE").ToString()
            ' PAYE must name an entity visible from the current one; the count query below returns
            ' zero when it is not.
            If String.IsNullOrEmpty(strValue) Then
                m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR1", "", p_iNbOfRej)
                Exit Try
            Else
                oSRequest.Append("SELECT COUNT(*) AS NUMELMNT FROM ENTITE WHERE ENTITE.TYPE_PARTENAIRE<>1 ")
                ' With Entity_Type 2 the visible set is the current entity plus entities whose
                ' ATTACH_ENTITY names it; otherwise it is the current entity, entities sharing its
                ' ATTACH_ENTITY, and the entity it is attached to.
                If (Entity_Type = 2) Then
                    oSRequest.Append(" AND (ENTITE.VPNAME = '")
                    oSRequest.Append(Entity_Name)
                    oSRequest.Append("' OR ENTITE.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                    oSRequest.Append(Entity_Name)
                    oSRequest.Append("')) ")
                Else
                    oSRequest.Append(" AND (ENTITE.VPNAME = '")
                    oSRequest.Append(Entity_Name)
                    oSRequest.Append("' OR ENTITE.ATTACH_ENTITY in (SELECT ATTACH_ENTITY FROM ENTITE WHERE VPNAME='")
                    oSRequest.Append(Entity_Name)
                    oSRequest.Append("') OR ENTITE.VPNAME in (SELECT ATTACH_ENTITY FROM ENTITE WHERE VPNAME='")
                    oSRequest.Append(Entity_Name)
                    oSRequest.Append("'))")
                End If
                ' This final condition narrows the visible set to the one PAYE entity, so a count
                ' of zero means that entity is outside the set or not a valid partner type.
                oSRequest.Append(" AND ENTITE.VPNAME = '")
                oSRequest.Append(strValue.Replace("'", "''"))
                oSRequest.Append("'")

                Try
                    p_oCmd.CommandText = oSRequest.ToString
                    oRs = p_oCmd.Execute()
                    oSRequest.Remove(0, oSRequest.Length)
                Catch ex As Exception
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)
                    FreeDbContext(oRs, Nothing, Nothing, 0)
                    Return blnRet
                End Try

                ' COUNT(*) always returns one row, so the value is read without an EOF check.
                If CInt(oRs.Fields("NUMELMNT").Value) = 0 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR2", "", p_iNbOfRej)
                    FreeDbContext(oRs, Nothing, Nothing, 0)
                    Exit Try
                End If
                oRs.Close()
                oRs = Nothing
            End If

            'Check mandatory fields: DBK/PAYEUR_NAME-----------------------------------------
            If (Not (p_blnTestOptImp)) OrElse _
               ((p_blnTestOptImp) AndAlso String.Compare(m_GetOptImpElement("DBCREADEB", p_oHashOptImp(p_strKeyOptImp).ToString()), "0") = 0) Then

                strValue = p_oHashMandatValue("BENEF_NAME").ToString()
                If String.IsNullOrEmpty(strValue) Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR3", "", p_iNbOfRej)
                    Exit Try
                Else
                    ' A payer is accepted only if it has a non-null BENEF_RIB, a TYPE of 2 or 3,
                    ' and a bank country in the list from GetSEPAZoneSQLList.
                    oSRequest.Append("select BENEF_LABEL from BENEF where VPNAME='")
                    oSRequest.Append(Entity_Name)
                    oSRequest.Append("' AND BENEF.BENEF_NAME =N'")
                    oSRequest.Append(strValue.Replace("'", "''"))

                    oSRequest.Append("' and not BENEF_RIB Is Null and (TYPE=2 Or TYPE=3) ")
                    oSRequest.Append(" AND BENEF.BENEF_BANK_COUNTRY IN (")
                    oSRequest.Append(GetSEPAZoneSQLList())
                    oSRequest.Append(")")

                    Try
                        p_oCmd.CommandText = oSRequest.ToString()
                        oRs = p_oCmd.Execute()
                        oSRequest.Remove(0, oSRequest.Length)
                    Catch ex As Exception
                        m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)
                        FreeDbContext(oRs, Nothing, Nothing, 0)
                        Return blnRet
                    End Try

                    If oRs.EOF Then
                        m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR4", "", p_iNbOfRej)
                        FreeDbContext(oRs, Nothing, Nothing, 0)
                        Exit Try
                    Else
                        ' The stored label is copied into the hashtable so the status lookup can
                        ' compare the new payer data with the existing mandate.
                        p_oHashMandatValue("BENEF_LABEL") = oRs.Fields("BENEF_LABEL").Value.ToString()
                    End If
                    oRs.Close()
                    oRs = Nothing
                End If
            End If

            'Check mandatory fields: RECURRENCE-------------------------------------------
            strValue = p_oHashMandatValue("RECURRENCE").ToString()
            If String.IsNullOrEmpty(strValue) Then
                m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR13", "", p_iNbOfRej)
                Exit Try
            Else
                ' OOFF becomes "0" and RECUR becomes "1"; these strings are later passed through
                ' CInt, so no other value may remain in the hashtable.
                Select Case strValue
                    Case "OOFF"
                        p_oHashMandatValue("RECURRENCE") = "0"
                    Case "RECUR"
                        p_oHashMandatValue("RECURRENCE") = "1"
                    Case Else
                        m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR12", "", p_iNbOfRej)
                        Exit Try
                End Select
            End If

            'Check mandatory fields: DBK/DATE_SIGN-------------------------------------------
            strValue = p_oHashMandatValue("DATE_SIGN").ToString()
            ' The signature date is optional here, but when present it must be exactly 10
            ' characters and pass IsValidDate; a missing date is checked again near the end
            ' against the computed status.
            If Not String.IsNullOrEmpty(strValue) Then
                If strValue.Length <> 10 OrElse Not IsValidDate(strValue) Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR10", "", p_iNbOfRej)
                    Exit Try
                End If
            End If

            'Check mandatory fields: DBK/DATE_SIGN_WHERE-------------------------------------------
            strValue = p_oHashMandatValue("DATE_SIGN_WHERE").ToString()
            If Not String.IsNullOrEmpty(strValue) Then
                If strValue.Length > 35 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR18", "", p_iNbOfRej)
                    Exit Try
                End If
            End If

            'Check mandatory fields: DATE_MIGR_FLAG-------------------------------------------
            strValue = p_oHashMandatValue("DATE_MIGR_FLAG").ToString()
            If String.IsNullOrEmpty(strValue) Then
                m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR19", "", p_iNbOfRej)
                Exit Try
            Else
                ' NEW becomes "0" and MIGRATE becomes "1"; anything else is rejected before the
                ' migration-only rules below are applied.
                Select Case strValue
                    Case "NEW"
                        p_oHashMandatValue("DATE_MIGR_FLAG") = "0"
                    Case "MIGRATE"
                        p_oHashMandatValue("DATE_MIGR_FLAG") = "1"
                    Case Else
                        m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR20", "", p_iNbOfRej)
                        Exit Try
                End Select

                ' When the caller runs in migration mode, every record must carry the MIGRATE
                ' flag.
                If p_iMigrate AndAlso String.Compare(p_oHashMandatValue("DATE_MIGR_FLAG").ToString(), "1") <> 0 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MDT_NOT_MIGRMDTE", "", p_iNbOfRej)
                    Exit Try
                End If

                ' For a new mandate the reference from before migration is cleared so a value in
                ' the file is not kept.
                If String.Compare(p_oHashMandatValue("DATE_MIGR_FLAG").ToString(), "0") = 0 Then
                    p_oHashMandatValue("REFBEFMIGR") = ""
                End If
            End If

            'Check mandatory fields: DBK/DATE_MIGR-------------------------------------------
            If String.Compare(p_oHashMandatValue("DATE_MIGR_FLAG").ToString(), "1") = 0 Then
                strValue = p_oHashMandatValue("DATE_MIGR").ToString()
                If String.IsNullOrEmpty(strValue) Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR21", "", p_iNbOfRej)
                    Exit Try
                Else
                    If strValue.Length <> 10 OrElse Not IsValidDate(strValue) Then
                        m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR22", "", p_iNbOfRej)
                        Exit Try
                    End If
                End If
            End If

            'Check mandatory fields: CNT_NUM_ID-------------------------------------------
            strValue = p_oHashMandatValue("CNT_NUM_ID").ToString()
            ' The following free-text fields are optional, with limits of 35, 70, 140 and 700
            ' characters; each overlong field rejects the whole record at the first failure.
            If Not String.IsNullOrEmpty(strValue) Then
                If strValue.Length > 35 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR23", "", p_iNbOfRej)
                    Exit Try
                End If
            End If
            strValue = p_oHashMandatValue("CNT_DESC").ToString()
            If Not String.IsNullOrEmpty(strValue) Then
                If strValue.Length > 35 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR24", "", p_iNbOfRej)
                    Exit Try
                End If
            Else
                ' An empty CNT_DESC is accepted except when the ICS country is LU, where the field
                ' is required.
                If String.Compare(p_oHashMandatValue("COUNTRY").ToString(), "LU") = 0 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MDT_MIGR_ERR4", "", p_iNbOfRej)
                    Exit Try
                End If
            End If
            strValue = p_oHashMandatValue("CNT_ID_DEB").ToString()
            If Not String.IsNullOrEmpty(strValue) Then
                If strValue.Length > 35 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR25", "", p_iNbOfRej)
                    Exit Try
                End If
            End If
            strValue = p_oHashMandatValue("CNT_DEB_PAY_FOR_NAME").ToString()
            If Not String.IsNullOrEmpty(strValue) Then
                If strValue.Length > 70 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR26", "", p_iNbOfRej)
                    Exit Try
                End If
            End If
            strValue = p_oHashMandatValue("CNT_DEB_PAY_FOR_ID").ToString()
            If Not String.IsNullOrEmpty(strValue) Then
                If strValue.Length > 35 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR27", "", p_iNbOfRej)
                    Exit Try
                End If
            End If
            strValue = p_oHashMandatValue("CNT_CREAN_PAY_FOR_NAME").ToString()
            If Not String.IsNullOrEmpty(strValue) Then
                If strValue.Length > 70 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR28", "", p_iNbOfRej)
                    Exit Try
                End If
            End If
            strValue = p_oHashMandatValue("CNT_CREAN_PAY_FOR_ID").ToString()
            If Not String.IsNullOrEmpty(strValue) Then
                If strValue.Length > 35 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR29", "", p_iNbOfRej)
                    Exit Try
                End If
            End If
            strValue = p_oHashMandatValue("INFO_CPLT_BACK").ToString()
            If Not String.IsNullOrEmpty(strValue) Then
                If strValue.Length > 140 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR30", "", p_iNbOfRej)
                    Exit Try
                End If
            End If
            strValue = p_oHashMandatValue("INFO_CPLT_OTHER").ToString()
            If Not String.IsNullOrEmpty(strValue) Then
                If strValue.Length > 700 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR31", "", p_iNbOfRej)
                    Exit Try
                End If
            End If

            'Check mandatory fields: COUNTRY-------------------------------------------
            strValue = p_oHashMandatValue("INFO_CPLT_LANG").ToString()
            ' The language code is replaced by a numeric code; an empty value defaults to "1033",
            ' the same as GB, and codes are matched exactly, so "fr" is rejected while "FR" gives
            ' "1036".
            If String.IsNullOrEmpty(strValue) Then
                p_oHashMandatValue("INFO_CPLT_LANG") = "1033"
            Else
                Select Case strValue
                    Case "DE"
                        p_oHashMandatValue("INFO_CPLT_LANG") = "1031"
                    Case "GB"
                        p_oHashMandatValue("INFO_CPLT_LANG") = "1033"
                    Case "ES"
                        p_oHashMandatValue("INFO_CPLT_LANG") = "1034"
                    Case "FR"
                        p_oHashMandatValue("INFO_CPLT_LANG") = "1036"
                    Case "gl-ES"
                        p_oHashMandatValue("INFO_CPLT_LANG") = "1110"
                    Case "ca-ES"
                        p_oHashMandatValue("INFO_CPLT_LANG") = "1027"
                    Case "eu-ES"
                        p_oHashMandatValue("INFO_CPLT_LANG") = "1069"
                    Case "IT"
                        p_oHashMandatValue("INFO_CPLT_LANG") = "1040"
                    Case "NL"
                        p_oHashMandatValue("INFO_CPLT_LANG") = "1043"
                    Case "PT"
                        p_oHashMandatValue("INFO_CPLT_LANG") = "2070"
                    Case Else
                        m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR32", "", p_iNbOfRej)
                        Exit Try
                End Select
            End If

            'Check mandatory fields for SIS 3: PAYEUR_EMAIL / PAYEUR_TEL
            If blnisTypeMd Then
                ' These two contact fields are required only when a signature server is configured
                ' for the ICS, as found by the first query.
                strValue = p_oHashMandatValue("PAYEUR_EMAIL").ToString()
                If String.IsNullOrEmpty(strValue) Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR36", "", p_iNbOfRej)
                    Exit Try
                End If
                strValue = p_oHashMandatValue("PAYEUR_TELEPHONE").ToString()
                If String.IsNullOrEmpty(strValue) Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR37", "", p_iNbOfRej)
                    Exit Try
                End If
            End If

            '-------------------------------------------------------------------------------
            oSRequest.Append("Select MDTMASTER.IDMANDAT,MDTMASTER.STATUS,BENEF.BENEF_NAME,BENEF.BENEF_LABEL,BENEF.BENEF_BIC_CODE,BENEF.BENEF_RIB,MDTMASTER.CNT_NUM_ID from MDTMASTER ")
            oSRequest.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTMASTER.PAYEUR AND BENEF.VPNAME = '")
            oSRequest.Append(Entity_Name)
            oSRequest.Append("' where MDTMASTER.REFERENCE = N'")

            ' Without a key reference, a placeholder literal is searched instead, so the lookup
            ' finds nothing and leads to the creation branch unless a stored reference equals that
            ' text.
            If String.IsNullOrEmpty(p_oHashMandatValue("KEY/REFERENCE").ToString) Then
                oSRequest.Append("$$IT IS A NEW MANDATE$$")
            Else
                oSRequest.Append(p_oHashMandatValue("KEY/REFERENCE").ToString.Replace("'", "''").Trim)
            End If

            oSRequest.Append("' and MDTMASTER.VPNAME = '")

            oSRequest.Append(Entity_Name)
            oSRequest.Append("' and IDICS in (SELECT IDICS FROM ICS WHERE CREAN = N'")
            oSRequest.Append(p_oHashMandatValue("KEY/CREAN").ToString().Replace("'", "''"))
            oSRequest.Append("' AND COUNTRY = '")
            oSRequest.Append(p_oHashMandatValue("KEY/COUNTRY").ToString().Replace("'", "''"))
            oSRequest.Append("' AND KEYCTRL = N'")
            oSRequest.Append(p_oHashMandatValue("KEY/KEYCTRL").ToString().Replace("'", "''"))
            oSRequest.Append("' AND CODE = N'")
            oSRequest.Append(Convert.ToString(p_oHashMandatValue("KEY/CODE")).Replace("'", "''"))
            oSRequest.Append("' AND IDCREAN = N'")
            oSRequest.Append(p_oHashMandatValue("KEY/IDCREAN").ToString().Replace("'", "''"))
            oSRequest.Append("' AND VPNAME = '")
            oSRequest.Append(Entity_Name)
            oSRequest.Append("')")

            Try
                p_oCmd.CommandText = oSRequest.ToString()
                ' The builder can be emptied before Execute because CommandText already holds its
                ' own copy of the query string.
                oSRequest.Remove(0, oSRequest.Length)
                oRs = p_oCmd.Execute()
            Catch ex As Exception
                m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)
                FreeDbContext(oRs, Nothing, Nothing, 0)
                Return blnRet
            End Try

            If Not oRs.EOF Then 'UPDATE / IF  A NEW MANDATE OR DBK IS EMPTY OR COULD NOT FIND OLD MANDAT
                ' p_iMode is returned to the caller: DEBTOR gives 3, CREDITOR gives 4, FREE or a
                ' defaulted type gives 2, and a creation gives 1.
                If String.Compare(p_oHashMandatValue("KEY/TYPEMODIF").ToString(), "DEBTOR") = 0 Then
                    p_iMode = 3
                Else
                    If String.Compare(p_oHashMandatValue("KEY/TYPEMODIF").ToString(), "CREDITOR") = 0 Then
                        p_iMode = 4
                    Else
                        p_iMode = 2
                    End If
                End If
                p_oHashMandatValue("IDMANDAT") = oRs.Fields("IDMANDAT").Value.ToString()

                'Check mandatory fields-------------------------------------------
                If CInt(oRs.Fields("STATUS").Value) <> 0 Then
                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR14", "", p_iNbOfRej)
                    FreeDbContext(oRs, Nothing, Nothing, 0)
                    Exit Try
                Else
                    ' The status for a modification is computed from the ICS, scheme, migration
                    ' flag and recurrence, plus the payer and contract values both as stored in
                    ' the database and as supplied in the record.
                    p_oHashMandatValue("STATUS") = m_GetStatusFromCycle(p_oCmd, p_oHashMandatValue("IDICS").ToString(), "MODIF", CInt(p_oHashMandatValue("SCHEMASDD")), CInt(p_oHashMandatValue("DATE_MIGR_FLAG")), 1, CInt(p_oHashMandatValue("RECURRENCE")), GetValueFromDbToStr(oRs, "BENEF_NAME"), GetValueFromDbToStr(oRs, "BENEF_LABEL"), GetValueFromDbToStr(oRs, "BENEF_BIC_CODE"), GetValueFromDbToStr(oRs, "BENEF_RIB"), GetValueFromDbToStr(oRs, "CNT_NUM_ID"), p_oHashMandatValue("BENEF_NAME").ToString(), p_oHashMandatValue("BENEF_LABEL").ToString(), p_oHashMandatValue("BENEF_BIC_CODE").ToString(), p_oHashMandatValue("BENEF_RIB").ToString(), p_oHashMandatValue("CNT_NUM_ID").ToString())

                    If blnTestGeneratOptImport Then
                        ' REQUESTDATA collects the inputs m_CalCulRum needs to build a reference;
                        ' IMPMODE is always "1" on this import path.
                        Dim rd1 As New REQUESTDATA
                        rd1.Add("DATEMIGROPT", p_oHashMandatValue("DATE_MIGR_FLAG").ToString)
                        rd1.Add("SCHEMA", p_oHashMandatValue("SCHEMASDD").ToString)
                        rd1.Add("TYPERECUR", p_oHashMandatValue("RECURRENCE").ToString)

                        rd1.Add("CNTNUMID", p_oHashMandatValue("CNT_NUM_ID").ToString)

                        rd1.Add("CREAN", p_oHashMandatValue("PAYE").ToString())
                        rd1.Add("PAYEUR", p_oHashMandatValue("PAYEUR").ToString())
                        ' ICS_LABEL joins the four identifier parts, for example FR, 12, ZZZ and
                        ' 123456 give FR12ZZZ123456.
                        rd1.Add("ICS_LABEL", p_oHashMandatValue("COUNTRY").ToString() + p_oHashMandatValue("KEYCTRL").ToString() + p_oHashMandatValue("CODE").ToString() + p_oHashMandatValue("IDCREAN").ToString())
                        ' BENEF_BANK_COUNTRY may be absent from the hashtable, so Nothing becomes
                        ' an empty string instead of failing on ToString.
                        rd1.Add("PAYEUR_CNT", If(p_oHashMandatValue("BENEF_BANK_COUNTRY") Is Nothing, "", p_oHashMandatValue("BENEF_BANK_COUNTRY").ToString()))
                        rd1.Add("DATESIGN", p_oHashMandatValue("DATE_SIGN").ToString())
                        rd1.Add("IMPMODE", "1")

                        ' For a modification the sequence token in the generated reference is
                        ' replaced by the existing IDMANDAT; the creation branch below keeps the
                        ' reference exactly as m_CalCulRum returns it.
                        p_oHashMandatValue("REFERENCE") = m_CalCulRum(rd1, Date.Now, p_oCmd).Replace("$000SEQ000$", p_oHashMandatValue("IDMANDAT").ToString())
                        rd1 = Nothing
                    End If
                End If
            Else 'CREATION / IF NO EXISTING MANDATE WITH KEY
                ' Creation passes empty strings for all old and new payer values, so the status
                ' depends only on the ICS, scheme, migration flag and recurrence.
                p_iMode = 1

                'Check mandatory fields-------------------------------------------
                p_oHashMandatValue("STATUS") = m_GetStatusFromCycle(p_oCmd, p_oHashMandatValue("IDICS").ToString(), "CREA", CInt(p_oHashMandatValue("SCHEMASDD")), CInt(p_oHashMandatValue("DATE_MIGR_FLAG")), 1, CInt(p_oHashMandatValue("RECURRENCE")), "", "", "", "", "", "", "", "", "", "")

                If blnTestGeneratOptImport Then
                    Dim rd1 As New REQUESTDATA
                    rd1.Add("DATEMIGROPT", p_oHashMandatValue("DATE_MIGR_FLAG").ToString)
                    rd1.Add("SCHEMA", p_oHashMandatValue("SCHEMASDD").ToString)
                    rd1.Add("TYPERECUR", p_oHashMandatValue("RECURRENCE").ToString)
                    rd1.Add("CNTNUMID", p_oHashMandatValue("CNT_NUM_ID").ToString)
                    rd1.Add("CREAN", p_oHashMandatValue("PAYE").ToString())
                    rd1.Add("PAYEUR", p_oHashMandatValue("PAYEUR").ToString())
                    rd1.Add("ICS_LABEL", p_oHashMandatValue("COUNTRY").ToString() + p_oHashMandatValue("KEYCTRL").ToString() + p_oHashMandatValue("CODE").ToString() + p_oHashMandatValue("IDCREAN").ToString())
                    rd1.Add("PAYEUR_CNT", If(p_oHashMandatValue("BENEF_BANK_COUNTRY") Is Nothing, "", p_oHashMandatValue("BENEF_BANK_COUNTRY").ToString()))
                    rd1.Add("DATESIGN", p_oHashMandatValue("DATE_SIGN").ToString())

                    rd1.Add("IMPMODE", "1")
                    p_oHashMandatValue("REFERENCE") = m_CalCulRum(rd1, Date.Now, p_oCmd)
                    rd1 = Nothing
                End If
            End If
            ' Reached from both branches, so the lookup recordset is closed here whether the
            ' mandate was found or not.
            oRs.Close()
            oRs = Nothing

            'Check if migration is true
            If String.Compare(p_oHashMandatValue("DATE_MIGR_FLAG").ToString(), "1") = 0 Then
                ' Migration rules are applied only to creations and FREE modifications;
                ' m_CtrlMigrMandat results 1, 2 and 5 reject the record, and any other result
                ' passes.
                If p_iMode = 1 OrElse p_iMode = 2 Then
                    Select Case m_CtrlMigrMandat(p_oHashMandatValue)
                        Case 1
                            m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MDT_MIGR_ERR1", "", p_iNbOfRej)
                            Exit Try
                        Case 2
                            m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MDT_MIGR_ERR2", "", p_iNbOfRej)
                            Exit Try
                        Case 5
                            m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MDT_MIGR_ERR5", "", p_iNbOfRej)
                            Exit Try
                    End Select
                End If
            End If

            'Check if signature is required
            If String.Compare(p_oHashMandatValue("STATUS").ToString(), "6") <> 0 AndAlso String.IsNullOrEmpty(p_oHashMandatValue("DATE_SIGN").ToString()) Then
                m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR11", "", p_iNbOfRej)
                Exit Try
            End If

            blnRet = True
        Catch ex As Exception
            ' Unexpected errors release the recordset and are raised as COM exceptions; the shared
            ' WriteStackTrace flag includes the stack trace only in the first report and the
            ' message alone afterwards.
            FreeDbContext(oRs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[61014]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61014]" & ex.Message)
            End If
        Finally
            oSRequest = Nothing
            strValue = Nothing
        End Try

        ' Assigning to the function name returns blnRet, which is still False when any check
        ' jumped out with Exit Try.
        m_CtrlMandat = blnRet
    End Function
#End Region

End Class
