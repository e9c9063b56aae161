' Retrieves stored mandate PDFs from the master and history tables, and prepares everything needed
' to generate a new mandate PDF. ImplEditPdf and ImplEditPdfHst each open their own ADO connection
' and check entity access. Each then reads the PDF blob, the reference and a concatenated ICS
' value, and returns the bytes with a size and a cleaned file name. m_CreatePdf works on a command
' supplied by the caller and only acts when m_IsPdfFilePresent reports no file. It gets a
' key='value'; parameter string from m_GetParamsForPdf, resizes the ICS logo and renders to a temp
' file, either with m_GeneratePdfFile or through an ApiFmt report, depending on GenPdf_Mode.
' Per-entity layout options are cached in m_HashOptPdf, so they are read from MDTOPTPDF at most
' once per entity that has a row there. Every failure is raised as a COM exception with a numeric
' prefix, and the stack trace is added only while WriteStackTrace is still false.
Imports System
Imports System.IO
Imports System.Text.RegularExpressions
Imports ADODB
Imports System.Text

Partial Public Class ImplMDTE
    Inherits BASE

#Region "Global Variables"

#End Region

#Region "ImplMDTE.ImplEditPdf"
    '------------------------------------------------------------------------------------------
    ' Procedure : ImplEditPdf
    ' DateTime  : 16/01/2012         
    ' Purpose   : Récupère le pdf de la table MDTMASTER
    ' Parameters:
    '              <IN>
    '                 p_strIdMandat : identifiant du mandat
    '              </IN>
    '              <OUT>
    '                 p_iSize       : Taille du fichier de sortie
    '                 p_strPdfName  : nom du pdf
    '              </OUT>  
    '------------------------------------------------------------------------------------------
    Public Function ImplEditPdf(ByVal p_strIdMandat As String, ByRef p_iSize As Integer, ByRef p_strPdfName As String) As Byte()

        ' The connection and command belong to this method. The success path closes them at the
        ' end, and FreeDbContext releases them on failure.
        Dim cn As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim strSql As New Text.StringBuilder("", 2048)
        Dim rcd As ADODB.Recordset = Nothing
        Dim objectFile As Byte() = Nothing
        ' Matches runs of characters that are not allowed in Windows file names: backslash, slash,
        ' colon, asterisk, question mark, double quote, angle brackets and pipe. Each run becomes
        ' one space, so "MANDAT_RF/01:A_X.PDF" becomes "MANDAT_RF 01 A_X.PDF".
        Dim ro_RegexFileName As New Regex("[\\//:\*\?""<>\|]+")

        Try
            ' Reset first, so a missing row or a null PDF column leaves the caller with size 0.
            ' p_strPdfName is not reset and keeps the caller's value in those cases.
            p_iSize = 0

            Call InitCommand(cmd, True)

            ' The cursor location must be set before Open so that recordsets from this connection
            ' use client-side cursors.
            cn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            cn.Open(Dsn_Fi)
            Call InitConnection(cn)

            cmd.ActiveConnection = cn

            ' The access check runs before any mandate data is queried. A failed check goes
            ' through RaiseComException with the resource key.
            If (Not IsMdtAccess(Entity_Name, cmd, "MASTERMDTE")) Then
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            '------------------------------------------------------------------
            ' RECUPERATION DU PDF STOCKE EN BDD
            '------------------------------------------------------------------
            strSql.Append("SELECT MDTMASTER.PDF,MDTMASTER.REFERENCE,")
            ' ODBC concat takes only two arguments, so three nested calls join COUNTRY, KEYCTRL,
            ' CODE and IDCREAN in that order. Because the join is a LEFT OUTER JOIN, a mandate
            ' without an ICS row still returns, with CREAN_ICS null.
            strSql.Append("{fn concat ({fn concat ({fn concat (ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS CREAN_ICS ")
            strSql.Append("FROM MDTMASTER LEFT OUTER JOIN ICS ON MDTMASTER.IDICS = ICS.IDICS ")
            strSql.Append(" WHERE ")
            strSql.Append(" MDTMASTER.VPNAME = '")
            ' Single quotes in the entity name are doubled so the SQL literal stays closed, and a
            ' Nothing entity becomes an empty string.
            strSql.Append(If(Entity_Name, "").Replace("'", "''"))
            strSql.Append("' ")
            strSql.Append(" AND MDTMASTER.IDMANDAT = ")
            ' CLng makes the identifier numeric before it is appended, so it needs no quoting. A
            ' non-numeric value such as "abc" throws here and is reported with the [61025] prefix.
            strSql.Append(CLng(p_strIdMandat))

            cmd.CommandText = strSql.ToString()
            ' Empties the builder once the text has been copied to the command.
            strSql.Remove(0, strSql.Length)

            rcd = cmd.Execute

            ' Both conditions must hold before anything is returned. Otherwise objectFile stays
            ' Nothing and p_iSize stays 0.
            If (Not rcd.EOF) Then
                If ((Not (rcd("PDF").Value Is System.DBNull.Value))) Then
                    ' The column is cast directly to a byte array, which requires it to be a
                    ' binary blob column.
                    objectFile = CType(rcd("PDF").Value, Byte())
                    p_iSize = objectFile.Length
                    ' Builds MANDAT_<REFERENCE>_<CREAN_ICS>.PDF and turns null parts into empty
                    ' strings. For example, both values null gives "MANDAT__.PDF". The regex then
                    ' replaces any illegal file-name characters that came from the data.
                    p_strPdfName = ro_RegexFileName.Replace("MANDAT_" + If(rcd("REFERENCE").Value Is System.DBNull.Value, "", rcd("REFERENCE").Value.ToString) _
                                   + "_" + If(rcd("CREAN_ICS").Value Is System.DBNull.Value, "", rcd("CREAN_ICS").Value.ToString) + ".PDF", " ")
                End If
            End If
            ' Cleanup on the success path. If an earlier step throws, these lines are skipped and
            ' the Catch block releases the objects instead.
            rcd.Close()
            rcd = Nothing

            cmd = Nothing
            cn.Close()
            cn = Nothing

            ' Nothing is returned when no row or no PDF was found, so callers must check the
            ' result or p_iSize.
            ImplEditPdf = objectFile

        Catch ex As Exception
            ' Releases the recordset, command and connection in whatever state they were left in
            ' when the exception occurred.
            Call FreeDbContext(rcd, cmd, cn, 0)

            ' The first error adds the stack trace inside an HTML comment marker and then sets the
            ' flag. Later errors raised while the flag stays true carry only the prefix and the
            ' message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[61025]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                Call RaiseComException("[61025]" + ex.Message)
            End If
        Finally
            ' Clears the local references whether the method succeeds or fails.
            strSql = Nothing
            ro_RegexFileName = Nothing
        End Try
    End Function

#End Region

#Region "Private ImplMDTE.m_GetParamsForPdf"
    '------------------------------------------------------------------------------------------
    ' Procedure : m_GetParamsForPdf
    ' DateTime  : 06/06/2017        
    ' Purpose   : Construit la liste des paramètres à passer à la méthode permettant de générer
    '             le PDF pour le mandat : La valeur des différents paramètres est extraite 
    '             de la table MDTMASTER
    '             Génération de la liste des paramètres au format suivant :
    '             <param1>=<valeur1>;<param2>=<valeur2>;...
    ' Parameters:
    '              <IN>
    '                 p_strIdMandat : identifiant du mandat 
    '              </IN>
    '              <OUT>
    '                 p_iInfoLang   : langue du mandat
    '                 p_strIdIcs    : identifiant ICS
    '                 p_oCmd        : objet commande
    '              </OUT>
    '------------------------------------------------------------------------------------------
    Private Function m_GetParamsForPdf(ByVal p_strIdMandat As String,
                                       ByRef p_iInfoLang As Integer,
                                       ByRef p_strIdIcs As String,
                                       ByRef p_oCmd As ADODB.Command) As String

        ' ro_strParams accumulates the returned parameter list. ro_strOptPdf builds the tagged
        ' option string that is stored in the cache.
        Dim ro_strParams As New Text.StringBuilder("", 4096)
        Dim ro_strOptPdf As New Text.StringBuilder("", 1024)
        Dim ro_rcd As ADODB.Recordset = Nothing
        Dim ro_strSql As New Text.StringBuilder("", 4096)

        ' Default result. It is overwritten only once the whole list has been built without error.
        m_GetParamsForPdf = ""

        Try
            '---------------------------------------------------------------------------------
            ' Chargement des options de personnalisation pour l'entité manipulée
            ' si pas encore chargé
            '---------------------------------------------------------------------------------
            If Not m_HashOptPdf.ContainsKey(Entity_Name) Then
                ' Runs only on the first call for an entity. If MDTOPTPDF has no row for it,
                ' nothing is cached, so this query runs again on every later call and the defaults
                ' below are used.
                ro_strSql.Append("SELECT FEMPTY, FENG, FSIMPLE, FSELECT FROM MDTOPTPDF")
                ro_strSql.Append(" WHERE VPNAME = '")
                ro_strSql.Append(If(Entity_Name, "").Replace("'", "''"))
                ro_strSql.Append("'")
                p_oCmd.CommandText = ro_strSql.ToString()
                ro_strSql.Remove(0, ro_strSql.Length)

                ro_rcd = p_oCmd.Execute()

                If Not ro_rcd.EOF Then
                    ' Options are wrapped in pseudo-XML tags so the later Contains checks can find
                    ' them. FEMPTY and FENG are appended as-is, so a flag is on only when the
                    ' value renders exactly as "1".
                    ro_strOptPdf.Append("<OPACH>")
                    ro_strOptPdf.Append(ro_rcd("FEMPTY").Value)
                    ro_strOptPdf.Append("</OPACH>")
                    ro_strOptPdf.Append("<OPATR>")
                    ro_strOptPdf.Append(ro_rcd("FENG").Value)
                    ro_strOptPdf.Append("</OPATR>")

                    ' When FSIMPLE is 1, the raw FSELECT text is appended after the OPASP tag.
                    ' That text is the only source of the CK... tags checked below, so every CK
                    ' flag is 0 unless FSIMPLE is 1. A null FSIMPLE makes the cast throw.
                    If (CType(ro_rcd("FSIMPLE").Value, Integer) = 1) Then
                        ro_strOptPdf.Append("<OPASP>1</OPASP>")
                        ro_strOptPdf.Append(ro_rcd("FSELECT").Value)
                    Else
                        ro_strOptPdf.Append("<OPASP>0</OPASP>")
                    End If

                    ' Add is safe here only because the ContainsKey check above guarantees the key
                    ' is new. Add throws on a duplicate key.
                    Call m_HashOptPdf.Add(Entity_Name, ro_strOptPdf.ToString())
                End If

                ' Closed whether or not an options row was found.
                ro_rcd.Close()
                ro_rcd = Nothing
            End If

            '------------------------------------------------------------------
            ' Récup infos 
            '------------------------------------------------------------------
            ro_strSql.Append("SELECT MDTMASTER.REFERENCE AS REF,")
            ' SCHEMASDD 0 maps to CORE and 1 maps to B2B. Any other value, including null, falls
            ' to the ELSE branch and gives COR1.
            ro_strSql.Append("CASE WHEN MDTMASTER.SCHEMASDD = 0 THEN 'CORE' WHEN MDTMASTER.SCHEMASDD = 1 THEN 'B2B' ELSE 'COR1' END AS SCHEMA_LABEL,")
            ro_strSql.Append("ENTITE.NOM AS CREAN_LABEL,")
            ' Same three-level ODBC concat as in the edit methods, exposed as ICS_LABEL. IDICS is
            ' also selected so the logo can be looked up afterwards.
            ro_strSql.Append("MDTMASTER.IDICS,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS ICS_LABEL,")

            ro_strSql.Append("SIGN_ENT.ADRESSE1 AS CREAN_ADR1,")
            ro_strSql.Append("SIGN_ENT.ADRESSE2 AS CREAN_ADR2,")
            ro_strSql.Append("SIGN_ENT.ADRESSE3 AS CREAN_ADR3,")
            ro_strSql.Append("SIGN_ENT.CODE_POSTAL AS CREAN_CPT,")
            ro_strSql.Append("SIGN_ENT.VILLE AS CREAN_CITY,")
            ro_strSql.Append("SIGN_ENT.CODEPAYS AS CREAN_CNT,")

            ro_strSql.Append("PAYEUR,")
            ro_strSql.Append("BENEF.BENEF_LABEL AS PAYEUR_LABEL,")
            ro_strSql.Append("BENEF.BENEF_ADDRESS AS PAYEUR_ADR,")
            ro_strSql.Append("BENEF.BENEF_POST_CODE AS PAYEUR_CPT,")
            ro_strSql.Append("BENEF.BENEF_TOWN AS PAYEUR_CITY,")
            ro_strSql.Append("BENEF.BENEF_COUNTRY AS PAYEUR_CNT,")
            ro_strSql.Append("BENEF.BENEF_BIC_CODE AS PAYEUR_BIC_CODE,")
            ro_strSql.Append("BENEF.BENEF_BANK_COUNTRY AS PAYEUR_BANK_CNT,")
            ro_strSql.Append("BENEF.BENEF_RIB AS PAYEUR_CPT_CODE,")

            ro_strSql.Append("MDTMASTER.PAYEUR_EMAIL,")

            ro_strSql.Append("MDTMASTER.RECURRENCE AS TYPERECUR,")
            ro_strSql.Append("MDTMASTER.DATE_SIGN AS DATESIGN,")
            ro_strSql.Append("MDTMASTER.DATE_SIGN_WHERE AS DATESIGNWHERE,")
            ro_strSql.Append("MDTMASTER.CNT_NUM_ID AS CNTNUMID,")
            ro_strSql.Append("MDTMASTER.CNT_DESC AS CNTDESC,")
            ro_strSql.Append("MDTMASTER.CNT_DEB_PAY_FOR_NAME AS CNTDEBPAYFORNAME,")
            ro_strSql.Append("MDTMASTER.CNT_DEB_PAY_FOR_ID AS CNTDEBPAYFORID,")
            ro_strSql.Append("MDTMASTER.CNT_CREAN_PAY_FOR_NAME AS CNTCREANPAYFORNAME,")
            ro_strSql.Append("MDTMASTER.CNT_CREAN_PAY_FOR_ID AS CNTCREANPAYFORID,")
            ro_strSql.Append("MDTMASTER.INFO_CPLT_BACK AS INFOCPLTBACK,")
            ro_strSql.Append("MDTMASTER.INFO_CPLT_OTHER AS INFOCPLTOTHER,")
            ro_strSql.Append("MDTMASTER.INFO_CPLT_LANG,")

            ro_strSql.Append("MDTMASTER.CNT_ID_DEB")

            ro_strSql.Append(" FROM MDTMASTER")

            ' Creditor name and address come from ENTITE and SIGN_ENT through PAYE. All four joins
            ' are outer joins, so missing side rows produce null columns instead of losing the
            ' mandate.
            ro_strSql.Append(" LEFT OUTER JOIN ENTITE ON MDTMASTER.PAYE = ENTITE.VPNAME")
            ro_strSql.Append(" LEFT OUTER JOIN SIGN_ENT ON MDTMASTER.PAYE = SIGN_ENT.VPNAME")

            ro_strSql.Append(" LEFT OUTER JOIN ICS ON MDTMASTER.VPNAME = ICS.VPNAME AND ICS.IDICS = MDTMASTER.IDICS")
            ' The debtor details are matched on both the payer name and the same entity, so BENEF
            ' rows from other entities are never picked up.
            ro_strSql.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTMASTER.PAYEUR AND BENEF.VPNAME = MDTMASTER.VPNAME")

            ro_strSql.Append(" WHERE MDTMASTER.VPNAME = '")
            ro_strSql.Append(If(Entity_Name, "").Replace("'", "''"))
            ro_strSql.Append("' AND MDTMASTER.IDMANDAT = ")
            ' Converted to a number for the same reasons as in ImplEditPdf. A non-numeric value
            ' fails with the [61029] prefix.
            ro_strSql.Append(CLng(p_strIdMandat))

            p_oCmd.CommandText = ro_strSql.ToString()

            '-- Execution de la requete
            ro_rcd = p_oCmd.Execute

            ' The builder is cleared only after Execute, so the same text is still there if the
            ' command has to be inspected.
            ro_strSql.Remove(0, ro_strSql.Length)

            ' When the mandate row is missing, only the option flags below are emitted, and
            ' p_iInfoLang and p_strIdIcs keep the caller's values.
            If (Not ro_rcd.EOF) Then
                '---------------------------------------------------------------------------------
                ' Récup infos communes pour la génération du Pdf
                '---------------------------------------------------------------------------------
                p_strIdIcs = ro_rcd("IDICS").Value.ToString
                ' A null INFO_CPLT_LANG makes this cast throw. The value later selects the date
                ' format and is passed on to the generator.
                p_iInfoLang = CType(ro_rcd("INFO_CPLT_LANG").Value, Integer)

                ' Each entry has the form KEY='value';. Free-text values have single quotes
                ' doubled and double quotes backslash-escaped, so a reference O'N"A becomes
                ' RU='O''N\"A'. SC, ID, IC and PR are appended without escaping.
                ro_strParams.Append("SC='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "SCHEMA_LABEL"))
                ro_strParams.Append("';")
                ro_strParams.Append("RU='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "REF").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("NC='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CREAN_LABEL").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("ND='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_LABEL").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("AD='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_ADR").Replace("'", "''").Replace("""", "\"""))
                ' This closes the quoted literal, concatenates chr(13) and reopens the literal,
                ' which puts a line break inside one value. For example: AD='1 Main St' & chr(13)
                ' & '75001 Paris - FR'.
                ro_strParams.Append("' & chr(13) & '")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_CPT").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append(" ")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_CITY").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append(" - ")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_CNT").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("ED='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_EMAIL").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ' ID is the bank country, then the result of GetIBANKeyAccount for the account,
                ' country and BIC, then the account code. A carriage return follows, and then the
                ' BIC on its own line.
                ro_strParams.Append("ID='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_BANK_CNT"))
                ro_strParams.Append(Me.GetIBANKeyAccount(Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_CPT_CODE"), Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_BANK_CNT"), Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_BIC_CODE")))
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_CPT_CODE"))
                ro_strParams.Append("' & chr(13) & '")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "PAYEUR_BIC_CODE"))
                ro_strParams.Append("';")
                ro_strParams.Append("IC='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "ICS_LABEL"))
                ro_strParams.Append("';")
                ro_strParams.Append("AC='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CREAN_ADR1").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append(" ")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CREAN_ADR2").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append(" ")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CREAN_ADR3").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("' & chr(13) & '")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CREAN_CPT").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append(" ")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CREAN_CITY").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append(" - ")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CREAN_CNT").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("PR='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "TYPERECUR"))
                ro_strParams.Append("';")
                ro_strParams.Append("DS='")

                ' A null signature date leaves DS empty. Locale 1033 puts the month first and any
                ' other locale puts the day first, so the 5th of March gives 03/05/yyyy or
                ' 05/03/yyyy. In a custom format "/" is replaced by the current culture's date
                ' separator.
                If (Not ro_rcd("DATESIGN").Value Is System.DBNull.Value) Then
                    If (p_iInfoLang = 1033) Then
                        ro_strParams.Append(CDate(ro_rcd("DATESIGN").Value).ToString("MM/dd/yyyy"))
                    Else
                        ro_strParams.Append(CDate(ro_rcd("DATESIGN").Value).ToString("dd/MM/yyyy"))
                    End If
                End If

                ro_strParams.Append("';")
                ro_strParams.Append("LS='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "DATESIGNWHERE").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("CD='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CNT_ID_DEB").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("NP='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CNTDEBPAYFORNAME").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("IP='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CNTDEBPAYFORID").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("NR='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CNTCREANPAYFORNAME").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("IR='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CNTCREANPAYFORID").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("IT='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CNTNUMID").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("DT='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "CNTDESC").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                ro_strParams.Append("AR='")
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "INFOCPLTBACK").Replace("'", "''").Replace("""", "\"""))
                ro_strParams.Append("';")
                '-- Caractere de retour à la ligne d'où la conversion
                ro_strParams.Append("IM='")
                ' Only the Environment.NewLine sequence is turned into the chr(13) concatenation.
                ' Other line-break forms pass through inside the literal unchanged.
                ro_strParams.Append(Me.GetValueFromDbToStr(ro_rcd, "INFOCPLTOTHER").Replace("'", "''").Replace("""", "\"""). _
                                           Replace(System.Environment.NewLine, "' & chr(13) & '"))
                ro_strParams.Append("';")
            End If

            ' Closed before the option flags are added. After this point the method works only on
            ' the cached string.
            ro_rcd.Close()
            ro_rcd = Nothing

            '---------------------------------------------------------------------------------
            ' Ajout des infos concernant les champs custom pour Pdf
            '---------------------------------------------------------------------------------
            If m_HashOptPdf.ContainsKey(Entity_Name) Then
                ' Each flag is emitted as 1 only when the exact tag with value 1 is present, and
                ' as 0 otherwise. Note that the cached OPASP tag is emitted under the key OPMSI.
                Dim ro_strOptCustom As String = m_HashOptPdf(Entity_Name).ToString()

                If ro_strOptCustom.Contains("<OPACH>1</OPACH>") Then
                    ro_strParams.Append("OPACH=1;")
                Else
                    ro_strParams.Append("OPACH=0;")
                End If

                If ro_strOptCustom.Contains("<OPATR>1</OPATR>") Then
                    ro_strParams.Append("OPATR=1;")
                Else
                    ro_strParams.Append("OPATR=0;")
                End If

                If ro_strOptCustom.Contains("<OPASP>1</OPASP>") Then
                    ro_strParams.Append("OPMSI=1;")
                Else
                    ro_strParams.Append("OPMSI=0;")
                End If

                If ro_strOptCustom.Contains("<CKNDE>1</CKNDE>") Then
                    ro_strParams.Append("CKNDE=1;")
                Else
                    ro_strParams.Append("CKNDE=0;")
                End If

                If ro_strOptCustom.Contains("<CKADE>1</CKADE>") Then
                    ro_strParams.Append("CKADE=1;")
                Else
                    ro_strParams.Append("CKADE=0;")
                End If

                If ro_strOptCustom.Contains("<CKEDE>1</CKEDE>") Then
                    ro_strParams.Append("CKEDE=1;")
                Else
                    ro_strParams.Append("CKEDE=0;")
                End If

                If ro_strOptCustom.Contains("<CKCDE>1</CKCDE>") Then
                    ro_strParams.Append("CKCDE=1;")
                Else
                    ro_strParams.Append("CKCDE=0;")
                End If

                If ro_strOptCustom.Contains("<CKNCR>1</CKNCR>") Then
                    ro_strParams.Append("CKNCR=1;")
                Else
                    ro_strParams.Append("CKNCR=0;")
                End If

                If ro_strOptCustom.Contains("<CKICR>1</CKICR>") Then
                    ro_strParams.Append("CKICR=1;")
                Else
                    ro_strParams.Append("CKICR=0;")
                End If

                If ro_strOptCustom.Contains("<CKACR>1</CKACR>") Then
                    ro_strParams.Append("CKACR=1;")
                Else
                    ro_strParams.Append("CKACR=0;")
                End If

                If ro_strOptCustom.Contains("<CKTMA>1</CKTMA>") Then
                    ro_strParams.Append("CKTMA=1;")
                Else
                    ro_strParams.Append("CKTMA=0;")
                End If

                If ro_strOptCustom.Contains("<CKLSI>1</CKLSI>") Then
                    ro_strParams.Append("CKLSI=1;")
                Else
                    ro_strParams.Append("CKLSI=0;")
                End If

                If ro_strOptCustom.Contains("<CKDSI>1</CKDSI>") Then
                    ro_strParams.Append("CKDSI=1;")
                Else
                    ro_strParams.Append("CKDSI=0;")
                End If

                If ro_strOptCustom.Contains("<CKICO>1</CKICO>") Then
                    ro_strParams.Append("CKICO=1;")
                Else
                    ro_strParams.Append("CKICO=0;")
                End If

                If ro_strOptCustom.Contains("<CKDCO>1</CKDCO>") Then
                    ro_strParams.Append("CKDCO=1;")
                Else
                    ro_strParams.Append("CKDCO=0;")
                End If

                If ro_strOptCustom.Contains("<CKARE>1</CKARE>") Then
                    ro_strParams.Append("CKARE=1;")
                Else
                    ro_strParams.Append("CKARE=0;")
                End If

                If ro_strOptCustom.Contains("<CKICM>1</CKICM>") Then
                    ro_strParams.Append("CKICM=1;")
                Else
                    ro_strParams.Append("CKICM=0;")
                End If
            Else
                ' When no options row exists, only the three main flags are emitted, all as 0, and
                ' none of the CK keys appear in the list.
                ro_strParams.Append("OPACH=0;")
                ro_strParams.Append("OPATR=0;")
                ro_strParams.Append("OPMSI=0;")
            End If

            '-- Retour de la liste des parametres passées en paramètre lors de la génération du Fichier Pdf
            m_GetParamsForPdf = ro_strParams.ToString()

        Catch ex As Exception
            ' Only the recordset is released, because the command and its connection belong to the
            ' caller.
            Call FreeDbContext(ro_rcd, Nothing, Nothing, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[61029]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                Call RaiseComException("[61029]" + ex.Message)
            End If
        Finally
            ro_strParams = Nothing
            ro_strSql = Nothing
            ro_strOptPdf = Nothing
        End Try
    End Function

#End Region

#Region "ImplMDTE.CreatePdf"
    '------------------------------------------------------------------------------
    '--- ImplMDTE.CreatePdf
    '------------------------------------------------------------------------------
    Private Sub m_CreatePdf(ByRef p_strPdfFileName As String,
                            ByRef p_strLogoOut As String,
                            ByVal p_strIdMandat As String,
                            ByRef p_oCmd As ADODB.Command)

        ' The ICS helper and the ApiFmt formatter are created on every call and released in
        ' Finally.
        Dim ro_oImplICS As New ImplIDCREANSEPA
        Dim ro_oApiFmt As New SERVEROBRLib.ApiFmt
        Dim iInfoLang As Integer
        Dim strIdIcs As String = Nothing
        Dim strParams As String = Nothing
        Dim tmp_logo As String

        Try
            ' Cleared before the presence check, which receives this variable. It stays empty when
            ' an exception is raised before a temp name is chosen.
            p_strPdfFileName = ""

            '------------------------------------------------------------------
            ' Si le fichier PDF n'est pas présent, on le génère
            ' Sinon, on ne fait rien puisqu'on refera appel à la méthode
            ' ImplEditPdf pour le récupérer, donc si on le génère une seconde
            ' fois ici pour le stocker dans la variable passée par référence,
            ' c'est totalement inutile
            '------------------------------------------------------------------
            If (Not m_IsPdfFilePresent(p_strIdMandat, p_oCmd, p_strPdfFileName)) Then
                '------------------------------------------------------------------
                ' Génération de la liste des paramètres au format suivant :
                ' <param1>=<valeur1>;<param2>=<valeur2>;...
                '------------------------------------------------------------------
                strParams = m_GetParamsForPdf(p_strIdMandat, iInfoLang, strIdIcs, p_oCmd)

                '------------------------------------------------------------------
                ' Récupération du logo de la banque représentée par l'ICS
                '------------------------------------------------------------------
                ro_oImplICS.Dsn_Fi = Dsn_Fi
                ' The helper gets the same data source, user and entity context as this instance,
                ' and it runs its query on the caller's command.
                ro_oImplICS.Dsn_FiType = Dsn_FiType
                ro_oImplICS.User_Name = User_Name
                ro_oImplICS.FullUser_Name = FullUser_Name
                ro_oImplICS.Entity_Name = Entity_Name

                ' The result is treated as the path of a temporary image file, which is deleted
                ' after resizing. An empty or Nothing result means the PDF gets no logo.
                tmp_logo = ro_oImplICS.ImplGetIcsLogo(strIdIcs, p_oCmd)

                '------------------------------------------------------------------
                ' S'il y a un logo à utiliser
                '------------------------------------------------------------------
                If (Not String.IsNullOrEmpty(tmp_logo)) Then
                    '------------------------------------------------------------------
                    ' Changement dimension logo ( 125x50 pour Mandat )
                    '------------------------------------------------------------------
                    p_strLogoOut = ro_oApiFmt.ChangeImageSize(tmp_logo, 125, 50)

                    '------------------------------------------------------------------
                    ' On supprimme le fichier temporaire du logo
                    '------------------------------------------------------------------
                    System.IO.File.Delete(tmp_logo)

                    '-- Ajout du paramètre pour le chemin + le nom du fichier temporaire contenant le logo
                    strParams += "LOGO='" + p_strLogoOut + "'"
                End If


                '------------------------------------------------------------------
                ' Appel de la méthode de génération dynamique qui retourne le
                ' chemin complet du fichier allant être généré
                '------------------------------------------------------------------
                p_strPdfFileName = Me.Get_TempFileName(System.IO.Path.GetTempPath(), "mdte" + p_strIdMandat, "pdf")

                '------------------------------------------------------------------
                ' Appel de la méthode de génération du Pdf à partir du Stream du template 
                '------------------------------------------------------------------
                If GenPdf_Mode = 0 Then
                    ' GenPdf_Mode 0 uses the in-process generator. Any other value renders
                    ' MANDAT.RPT, and because the path is joined by plain concatenation,
                    ' Install_Path must end with a directory separator.
                    Call m_GeneratePdfFile(strParams, iInfoLang, p_strPdfFileName)
                Else
                    '-- Mode CR Crystal
                    ro_oApiFmt.GenerateReport(iInfoLang, strParams, Install_Path + "MANDAT.RPT", p_strPdfFileName)
                End If
            End If

        Catch ex As Exception
            ' No database objects are freed here, because the command and its connection belong to
            ' the caller.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[61029]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                Call RaiseComException("[61029]" + ex.Message)
            End If
        Finally
            ' Releases the helper objects whether generation succeeded or not.
            tmp_logo = Nothing
            ro_oImplICS = Nothing
            ro_oApiFmt = Nothing
        End Try

    End Sub
#End Region

#Region "ImplMDTE.ImplEditPdfHst"
    '------------------------------------------------------------------------------------------
    ' Procedure : ImplEditPdfHst
    ' DateTime  : 16/01/2012         
    ' Purpose   : Récupère le pdf de la table MDTMASHST
    ' Parameters:
    '              <IN>
    '                 p_strIdMandatHst : identifiant du mandatHst
    '              </IN>
    '              <OUT>
    '                 p_iSize       : Taille du fichier de sortie
    '                 p_strPdfName  : nom du pdf
    '              </OUT>  
    '------------------------------------------------------------------------------------------
    Public Function ImplEditPdfHst(ByVal p_strIdMandatHst As String, ByRef p_iSize As Integer, ByRef p_strPdfName As String) As Byte()

        ' Mirrors ImplEditPdf but reads MDTMASTERHST keyed by IDMANDATHST. Errors carry the
        ' [61030] prefix.
        Dim cn As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim strSql As New Text.StringBuilder("", 2048)
        Dim rcd As ADODB.Recordset = Nothing
        Dim objectFile As Byte() = Nothing
        Dim ro_RegexFileName As New Regex("[\\//:\*\?""<>\|]+")

        Try
            p_iSize = 0

            Call InitCommand(cmd, True)

            cn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            cn.Open(Dsn_Fi)
            Call InitConnection(cn)

            cmd.ActiveConnection = cn

            ' History reads are gated by the same MASTERMDTE access right as the live mandate
            ' table.
            If (Not IsMdtAccess(Entity_Name, cmd, "MASTERMDTE")) Then
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            '------------------------------------------------------------------
            ' RECUPERATION DU PDF STOCKE EN BDD
            '------------------------------------------------------------------
            strSql.Append("SELECT MDTMASTERHST.PDF,MDTMASTERHST.REFERENCE,")
            strSql.Append("{fn concat ({fn concat ({fn concat (ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS CREAN_ICS ")
            ' This fragment has no trailing space, which is fine because the next fragment starts
            ' with one. Both must keep a separator if either is edited.
            strSql.Append("FROM MDTMASTERHST LEFT OUTER JOIN ICS ON MDTMASTERHST.IDICS = ICS.IDICS")
            strSql.Append(" WHERE ")
            strSql.Append(" MDTMASTERHST.VPNAME = '")
            strSql.Append(If(Entity_Name, "").Replace("'", "''"))
            strSql.Append("' ")
            strSql.Append(" AND MDTMASTERHST.IDMANDATHST = ")
            ' Non-numeric history identifiers throw here and are reported with the [61030] prefix.
            strSql.Append(CLng(p_strIdMandatHst))

            cmd.CommandText = strSql.ToString()
            strSql.Remove(0, strSql.Length)

            rcd = cmd.Execute

            If (Not rcd.EOF) Then
                If ((Not (rcd("PDF").Value Is System.DBNull.Value))) Then
                    objectFile = CType(rcd("PDF").Value, Byte())
                    p_iSize = objectFile.Length
                    ' Produces the same MANDAT_<REFERENCE>_<CREAN_ICS>.PDF pattern as ImplEditPdf,
                    ' so a history copy gets the same name as the live one.
                    p_strPdfName = ro_RegexFileName.Replace("MANDAT_" + If(rcd("REFERENCE").Value Is System.DBNull.Value, "", rcd("REFERENCE").Value.ToString) _
                                   + "_" + If(rcd("CREAN_ICS").Value Is System.DBNull.Value, "", rcd("CREAN_ICS").Value.ToString) + ".PDF", " ")
                End If
            End If
            rcd.Close()
            rcd = Nothing

            cmd = Nothing
            cn.Close()
            cn = Nothing

            ' Returns Nothing when no history row or no stored PDF exists. In that case p_iSize
            ' stays 0.
            ImplEditPdfHst = objectFile

        Catch ex As Exception
            ' Releases every ADO object that was opened, whatever its state when the exception
            ' occurred.
            Call FreeDbContext(rcd, cmd, cn, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[61030]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                Call RaiseComException("[61030]" + ex.Message)
            End If
        Finally
            strSql = Nothing
            ro_RegexFileName = Nothing
        End Try
    End Function

#End Region

End Class
