Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Text
Imports ADODB
Imports System.Xml

''' <summary>
''' Builds XML about mandate uses from MDTEUTILSDDLAST, MDTEUTILSDD and their joined tables, and
''' imports mandate-use records from an XML file into MDTEUTIL. Each public entry opens its own
''' ADODB connection on Dsn_Fi and calls IsMdtAccess with "MASTERMDTE" before reading or writing
''' mandate-use rows. Each catch block reports through RaiseComException with a bracketed numeric
''' code. The shared WriteStackTrace flag means only the first raise in a chain adds the stack trace
''' inside an XML comment.
''' </summary>
Public Class ImplUTIL
    Inherits BASE

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Récup du code page windows utilisé pour enregistrer l'enregistrement                 '
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Title  : GetThreadLocale
    ' Purpose: fournit le code  page windows (et donc la langue windows)
    ' Inputs : voir WinNt Platform SDK
    ' Outputs: voir WinNt Platform SDK
    ' Assumes: rien
    ' Effects: rien
    Private Declare Auto Function GetThreadLocale Lib "kernel32.dll" () As Integer

#Region "Listing - Récupération des utilisations de mandat"

    '*******************************************************
    ' Purpose: Récupération de la liste des utilisation de mandat
    ' Inputs: 
    '     p_strCurPage : numero de la page courante
    '     p_strPageSize : taille des pages (Nombre d'elements par pages)
    '     p_strWhere: clause where de la requete (optionnel)
    '     p_iFilterId : Identifiant du filtre
    ' Outputs: 
    '   ImplList : chaine contenant le XML resultat
    ' Exceptions:
    '*******************************************************
    Public Function ImplList(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strWhere As String = "", Optional ByVal p_iFilterId As Integer = 0) As String

        ' ImplList returns the XML from GetPagination followed by a <lstutil> element with one
        ' <row> per mandate use on the requested page. The work runs inside a transaction that the
        ' normal path ends with RollbackTrans, since nothing is written. Each row that carries a
        ' transfer id triggers one more query for its transfer tooltip. A page of N rows can
        ' therefore cost up to N + 2 queries: the count, the page, and one per row.
        Dim StrReturn As New System.Text.StringBuilder("", 4096)
        ' Receives the extra filter condition written by FormatRequestWithException. It stays
        ' empty when p_iFilterId is zero or negative.
        Dim strSubSql As New System.Text.StringBuilder("", 512)
        ' Holds the COUNT query given to GetPagination. strSQLReturns below is reused: first for
        ' the page query, then, after being cleared, for each per-row transfer query.
        Dim strSQL As New System.Text.StringBuilder("", 1024)
        ' Emptied with Remove after each CommandText assignment, so the next Append starts from an
        ' empty buffer.
        Dim strSQLReturns As New System.Text.StringBuilder("", 1024)

        ' Released by Close on the normal path, or by FreeDbContext in the Catch block when
        ' anything fails.
        Dim objConn As Connection = New Connection
        Dim oCmd As Command = New Command
        ' Starts as Nothing so FreeDbContext in the Catch block can be called even when no query
        ' has run yet.
        Dim oRs As Recordset = Nothing
        Dim hdl As New System.Text.StringBuilder("", 256)
        ' Filled by GetRows as a two-dimensional array indexed (column, row). Column numbers
        ' follow the SELECT list of the page query, so aValues.GetLength(1) is the number of rows
        ' fetched.
        Dim aValues As Array
        Dim iValues As Integer

        ' These three flags are only read after IsMdtAccess and OptionViewList have run. The
        ' second and third are passed to OptionViewList and tested right after it returns.
        Dim bRight As Boolean 'Consultation de la fiche autorisée
        Dim bCrypted As Boolean 'Cryptage du RIB à réaliser
        Dim bMDTRight As Boolean 'Visibilite du mandataire
        ' Holds two SQL fragments keyed by the strings "700" and "711". Both contain the
        ' *$*EXCEPT*$* marker and are passed with the filter id to FormatRequestWithException.
        Dim hshArgsException As New Hashtable(2)
        ' Used only to format the transfer amount with its currency inside the transfer tooltip.
        Dim csmo As New SERVEROBRLib.currency
        'Niveau d'isolation
        Dim iTransLevel As Integer = 0

        ' The empty result is set first, so the function returns "" if an error is raised before
        ' the final assignment.
        ImplList = ""

        ' Any failure inside this block reaches the Catch. The Catch passes iTransLevel to
        ' FreeDbContext, which is 0 until BeginTrans has run.
        Try
            'Ouverture de la connection
            Call InitCommand(oCmd, True)
            ' Set before Open so that every recordset produced through this connection uses a
            ' client-side cursor.
            objConn.CursorLocation = CursorLocationEnum.adUseClient 'otherwise RecordCount returns -1

            ' Dsn_Fi is the connection string. InitConnection and the ActiveConnection assignment
            ' both need the connection to be open first.
            objConn.Open(Dsn_Fi)
            Call InitConnection(objConn)
            oCmd.ActiveConnection = objConn
            'Récupération des droits de consultation (OUI / NON)
            bRight = Me.IsMdtAccess(Entity_Name, oCmd, "MASTERMDTE")
            ' The access check runs before any mandate-use query. Without access,
            ' RaiseComException is called with the resource key and no SQL below is meant to run.
            If Not bRight Then
                'L'utilisateur n'a pas le droit de consultation
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            'Détermine si le mandant doit voir le RIB complet ou bien si tous les RIBs doivent être cachés
            Call OptionViewList("MANDATFR", "1", Entity_Name, oCmd, bCrypted, bMDTRight)
            ' Read-uncommitted isolation is chosen only when hidden account numbers are requested
            ' and Dsn_FiType is 1. In ADO the IsolationLevel takes effect at the next BeginTrans,
            ' so it must be set before the BeginTrans further down.
            If bCrypted AndAlso Dsn_FiType = 1 Then
                'Necessary BEFORE the list is loaded to avoid the locking of the table (Lock  UPDATE ON INVOICE)
                objConn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            'Retourne un fichier vide si le mandant ne dispose pas des droits de consultation, rappel, [manipulation]
            If bMDTRight AndAlso String.IsNullOrEmpty(p_strPageSize) Then
                ' Early exit when bMDTRight is set and no page size was given. Only pagination XML
                ' is returned, computed with page size "20" from a constant query that yields
                ' zero. Dsn_FiType 1 uses the form without FROM DUAL. No <lstutil> element is
                ' produced, and no transaction has been started, so none needs ending.
                StrReturn.Append(Me.GetPagination(p_strCurrentPage, "20", If(Dsn_FiType = 1, "SELECT 0 AS NUMELMNT", "SELECT 0 AS NUMELMNT FROM DUAL"), oCmd, ""))
                oCmd = Nothing
                objConn.Close()
                objConn = Nothing
                ImplList = StrReturn.ToString
                Exit Function
            End If
            ' Every later use of the page size, in GetPagination and LimiteRow, falls back to 20
            ' rows when the caller passes nothing.
            If String.IsNullOrEmpty(p_strPageSize) Then p_strPageSize = "20"

            ' BeginTrans returns the nesting level, which is kept so FreeDbContext can be told
            ' about the open transaction if a later step fails.
            iTransLevel = objConn.BeginTrans()

            ' When a filter id is given, p_strWhere gains " AND MDTEUTILSDDLAST.IDMANDAT IN
            ' (SELECT MDTMASTER.IDMANDAT FROM MDTMASTER WHERE MDTMASTER.VPNAME = '<entity>'
            ' <strSubSql>)". The filter therefore restricts the list through the mandate master
            ' rows of the same entity.
            If p_iFilterId > 0 Then
                '-------------------------------------------------
                ' Mise à jour de la clause where suivant le filtre
                '-------------------------------------------------
                'Instanciation de l'objet
                hshArgsException.Add("700", "MDTMASTER.IDMANDAT IN (SELECT MDTEGRPMDT.IDMANDAT FROM MDTEGRPMDT,MDTEGRP,MDTEGRPUSR WHERE MDTEGRPUSR.IDGRP = MDTEGRP.IDGRP AND MDTEGRPMDT.IDGRP = MDTEGRP.IDGRP AND MDTEGRP.VPNAME = '" & Me.Entity_Name & "' AND MDTEGRPUSR.VUNAME = '" & Me.User_Name & "'  AND *$*EXCEPT*$*)")
                ' Both fragments compare VPNAME with Entity_Name. The first also compares VUNAME
                ' with User_Name. The *$*EXCEPT*$* marker is left in the text for
                ' FormatRequestWithException to process.
                hshArgsException.Add("711", "MDTMASTER.IDMANDAT IN (SELECT MDTMASTERHST.IDMANDAT FROM (select max(DATE_TIME_CREA) AS DATE_TIME_CREA,IDMANDAT from MDTMASTERHST WHERE VPNAME='" & Me.Entity_Name & "' AND (ID_ACTION = 1 OR ID_ACTION = 2 OR ID_ACTION = 15 OR ID_ACTION = 16) AND (STATUS = 0 OR STATUS = 3) GROUP BY IDMANDAT) MDTMASTERHST WHERE *$*EXCEPT*$*)")
                ' Writes its result into strSubSql. That text is appended directly after the
                ' closing quote of the VPNAME condition, with no connector added here.
                Call Me.FormatRequestWithException(oCmd, p_iFilterId, strSubSql, hshArgsException)
                '--- Ensemble de la requete
                p_strWhere &= " AND MDTEUTILSDDLAST.IDMANDAT IN (SELECT MDTMASTER.IDMANDAT FROM MDTMASTER WHERE MDTMASTER.VPNAME = '" & Me.Entity_Name & "' " & strSubSql.ToString & ")"
            End If

            '--- Requete décomptant le nombre d'éléments (utilisé pour la pagination du tableau)
            strSQL.Append("SELECT COUNT(*) AS NUMELMNT FROM MDTEUTILSDDLAST")
            ' The count query repeats the two joins of the page query. A p_strWhere that names
            ' ENTITE or BENEF columns is then valid in both queries, and the count matches the
            ' rows listed.
            strSQL.Append(" LEFT OUTER JOIN ENTITE ON MDTEUTILSDDLAST.PAYE = ENTITE.VPNAME")
            strSQL.Append(" LEFT OUTER JOIN BENEF_TMP BENEF ON BENEF.BENEF_NAME = MDTEUTILSDDLAST.PAYEUR AND BENEF.VPNAME = MDTEUTILSDDLAST.VPNAME AND BENEF.IDTRSVIRPROD = MDTEUTILSDDLAST.IDTRSVIR")
            ' Rows are always limited to the current entity. p_strWhere is appended raw after the
            ' trailing space, so a non-empty caller clause has to start with its own connector
            ' such as AND.
            strSQL.Append(" WHERE MDTEUTILSDDLAST.VPNAME = '")
            strSQL.Append(Me.Entity_Name)
            strSQL.Append("' ")
            ' The same p_strWhere, including any filter condition added above, ends both the count
            ' query and the page query.
            strSQL.Append(p_strWhere)

            '--- Requete principale
            strSQLReturns.Append("SELECT MDTEUTILSDDLAST.IDMANDAT,MDTEUTILSDDLAST.REFERENCE,MDTEUTILSDDLAST.SCHEMASDD,MDTEUTILSDDLAST.PAYE,ENTITE.NOM,MDTEUTILSDDLAST.PAYEUR,MDTEUTILSDDLAST.SEQ,MDTEUTILSDDLAST.DATEUTIL,MDTEUTILSDDLAST.REFTRN,MDTEUTILSDDLAST.IDTRSVIR,BENEF.BENEF_LABEL,")
            ' The column order of this SELECT fixes the indexes read from aValues: 0 IDMANDAT, 1
            ' REFERENCE, 2 SCHEMASDD, 3 PAYE, 4 ENTITE.NOM, 5 PAYEUR, 6 SEQ, 7 DATEUTIL, 8 REFTRN,
            ' 9 IDTRSVIR and 10 BENEF_LABEL. Indexes 11 to 18 hold the BENEF details ending with
            ' BENEF_RIB, then 19 DATECREA and 20 CNT. Inserting a column shifts every later index.
            strSQLReturns.Append("BENEF.BENEF_COUNTRY,BENEF.BENEF_BANK_NAME,")
            strSQLReturns.Append("BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_BIC_CODE,")
            strSQLReturns.Append("BENEF.BENEF_RIB_TYPE,BENEF.BENEF_TOWN,")
            strSQLReturns.Append("BENEF.BENEF_BANK_TOWN,BENEF.BENEF_RIB,MDTEUTILSDDLAST.DATECREA,MDTEUTILSDDINC.CNT")
            strSQLReturns.Append(" FROM MDTEUTILSDDLAST ")
            strSQLReturns.Append(" LEFT OUTER JOIN ENTITE ON MDTEUTILSDDLAST.PAYE = ENTITE.VPNAME")
            ' BENEF_TMP is matched on payer name, entity and transfer id (IDTRSVIRPROD =
            ' IDTRSVIR). Being an outer join, rows without a matching beneficiary still appear,
            ' with null BENEF columns.
            strSQLReturns.Append(" LEFT OUTER JOIN BENEF_TMP BENEF ON BENEF.BENEF_NAME = MDTEUTILSDDLAST.PAYEUR AND BENEF.VPNAME = MDTEUTILSDDLAST.VPNAME AND BENEF.IDTRSVIRPROD = MDTEUTILSDDLAST.IDTRSVIR")
            ' MDTEUTILSDDINC is joined only in the page query, not the count query. Its CNT feeds
            ' <inc>, and a row with no match gives DBNull, which ToString turns into an empty
            ' <inc>.
            strSQLReturns.Append(" LEFT OUTER JOIN MDTEUTILSDDINC ON MDTEUTILSDDLAST.VPNAME = MDTEUTILSDDINC.VPNAME AND MDTEUTILSDDINC.IDTRSVIR = MDTEUTILSDDLAST.IDTRSVIR")
            strSQLReturns.Append(" WHERE MDTEUTILSDDLAST.VPNAME = '")
            strSQLReturns.Append(Me.Entity_Name)
            strSQLReturns.Append("' ")
            ' The page query has no ORDER BY of its own; ordering by IDMANDAT descending is handed
            ' to LimiteRow below.
            strSQLReturns.Append(p_strWhere)

            '--- Lancement de la requete
            StrReturn.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, strSQL.ToString, oCmd, ""))
            ' LimiteRow receives the page query, the page size, the current page, the ordering key
            ' and Dsn_FiType, and its result becomes the command text. Unlike ImplView, no Move or
            ' row count is applied after execution, so the page consists of exactly the rows that
            ' query returns.
            oCmd.CommandText = Me.LimiteRow(strSQLReturns.ToString(), p_strPageSize, p_strCurrentPage, "MDTEUTILSDDLAST.IDMANDAT DESC", Dsn_FiType)
            ' Clearing here lets the same builder hold each per-row transfer query inside the
            ' loop.
            strSQLReturns.Remove(0, strSQLReturns.Length)
            ' GetPagination has already put the pagination XML into StrReturn, so the page rows
            ' are appended after it.
            oRs = oCmd.Execute

            'remplissage du XML
            If Not oRs.EOF Then
                ' GetRows copies every fetched row into aValues. The recordset can then be closed
                ' and oRs reused for the per-row transfer queries, which run on the same command.
                aValues = oRs.GetRows
                'libère le recordset
                oRs.Close()
                oRs = Nothing

                ' Free-text columns are wrapped in CDATA so their characters need no escaping. Id,
                ' sequence, transfer id, rib type and count are written raw. A DBNull value
                ' becomes an empty element because DBNull.ToString returns "".
                StrReturn.Append("<lstutil>")
                For iValues = 0 To aValues.GetLength(1) - 1
                    StrReturn.Append("<row>")
                    StrReturn.Append("<id>")
                    StrReturn.Append(aValues.GetValue(0, iValues).ToString)
                    StrReturn.Append("</id>")
                    StrReturn.Append("<ref><![CDATA[")
                    StrReturn.Append(aValues.GetValue(1, iValues).ToString)
                    StrReturn.Append("]]></ref>")
                    StrReturn.Append("<sch><![CDATA[")
                    StrReturn.Append(aValues.GetValue(2, iValues).ToString)
                    StrReturn.Append("]]></sch>")
                    StrReturn.Append("<paye><![CDATA[")
                    StrReturn.Append(aValues.GetValue(3, iValues).ToString)
                    StrReturn.Append("]]></paye>")
                    StrReturn.Append("<npaye><![CDATA[")
                    StrReturn.Append(aValues.GetValue(4, iValues).ToString)
                    StrReturn.Append("]]></npaye>")
                    StrReturn.Append("<payeur><![CDATA[")
                    StrReturn.Append(aValues.GetValue(5, iValues).ToString)
                    StrReturn.Append("]]></payeur>")
                    ' SEQ is written as stored. The import maps FIRST, OOFF, RECUR and FNAL to 1,
                    ' 0, 3 and 2 before storing.
                    StrReturn.Append("<seq>")
                    StrReturn.Append(aValues.GetValue(6, iValues).ToString)
                    StrReturn.Append("</seq>")


                    StrReturn.Append("<dateutil>")
                    ' <dateutil> stays empty when the value at index 6 is DBNull. Otherwise the
                    ' value at index 7 goes through CDate. GetThreadLocale is called for each row:
                    ' 1033 gives month first (MM/dd/yyyy), any other locale gives day first
                    ' (dd/MM/yyyy).
                    If aValues.GetValue(6, iValues) IsNot System.DBNull.Value Then
                        If GetThreadLocale() = 1033 Then
                            StrReturn.Append(CDate(aValues.GetValue(7, iValues)).ToString("MM/dd/yyyy"))
                        Else
                            StrReturn.Append(CDate(aValues.GetValue(7, iValues)).ToString("dd/MM/yyyy"))
                        End If
                    End If

                    StrReturn.Append("</dateutil>")
                    StrReturn.Append("<reftrn><![CDATA[")
                    StrReturn.Append(aValues.GetValue(8, iValues).ToString)
                    StrReturn.Append("]]></reftrn>")
                    ' <idtrs> holds the transfer id. It is empty for uses not linked to a
                    ' transfer, and in that case no tooltip query runs.
                    StrReturn.Append("<idtrs>")
                    StrReturn.Append(aValues.GetValue(9, iValues).ToString)
                    StrReturn.Append("</idtrs>")

                    '> utility for tootlip on virement
                    If Not String.IsNullOrEmpty(aValues.GetValue(9, iValues).ToString) Then
                        ' Builds the tooltip query for one transfer, with the IDTRSVIR value
                        ' inserted as a literal and VIR_TYPE fixed at 6. STATUS_VIR is joined on
                        ' both transfer id and current status, so the rows describe the current
                        ' status. They are sorted newest STATUS_DATE first and only the first row
                        ' is read.
                        strSQLReturns.Append("SELECT AGENCE.CODEPAYS,CPTE.IBAN_KEY,CPTE.COMPTE,VIR.STATUS,VIR.REC_DATE,VIR.AMOUNT,")
                        strSQLReturns.Append("VIR.CURRENCY_AMOUNT,SIGN_ENT.IDBIC,STATUS_VIR.STATUS_DATE,STATUS_VIR.STATUS_VUNAME,VIR.STATUS_FULLVUNAME")
                        strSQLReturns.Append(" FROM VIR,STATUS_VIR,SIGN_ENT,CPTE,AGENCE")
                        ' The ODBC escape {fn rtrim(...)} strips trailing spaces from
                        ' SIGN_ENT.VPNAME before comparing it with VIR.BANKEMET, so padded values
                        ' still match.
                        strSQLReturns.Append(" WHERE VIR.BANKEMET = {fn rtrim(SIGN_ENT.VPNAME)} AND VIR.VIR_TYPE = 6 AND VIR.IDTRSVIR = ")
                        strSQLReturns.Append(aValues.GetValue(9, iValues).ToString)
                        strSQLReturns.Append(" AND VIR.IDTRSVIR = STATUS_VIR.IDTRSVIR AND VIR.STATUS = STATUS_VIR.STATUS AND CPTE.CODEAGENCE = AGENCE.CODEAGENCE AND CPTE.COMPTE = VIR.ACCT_FROM")
                        strSQLReturns.Append(" ORDER BY STATUS_VIR.STATUS_DATE DESC")
                        oCmd.CommandText = strSQLReturns.ToString()
                        ' The builder is emptied right after use, so the next row with a transfer
                        ' id starts a fresh query.
                        strSQLReturns.Remove(0, strSQLReturns.Length)
                        oRs = oCmd.Execute

                        ' When the transfer query returns nothing, the row simply has no
                        ' <FormatToolTipVir> element. The recordset is still closed below.
                        If Not oRs.EOF Then
                            StrReturn.Append("<FormatToolTipVir>")
                            StrReturn.Append("<lasts>")
                            ' Only the first record is read: the latest status, its date, user and
                            ' the amount fields of the transfer.
                            StrReturn.Append(oRs.Fields("STATUS").Value.ToString)
                            StrReturn.Append("</lasts>")
                            StrReturn.Append("<lastsdate>")
                            ' STATUS_DATE is converted to text and back through CDate, then
                            ' written with seconds. The month-first or day-first order follows the
                            ' same locale test used for the other dates.
                            If GetThreadLocale() = 1033 Then
                                StrReturn.Append(CDate(oRs.Fields("STATUS_DATE").Value.ToString).ToString("MM/dd/yyyy HH:mm:ss"))
                            Else
                                StrReturn.Append(CDate(oRs.Fields("STATUS_DATE").Value.ToString).ToString("dd/MM/yyyy HH:mm:ss"))
                            End If

                            StrReturn.Append("</lastsdate>")
                            ' The user is written as "<STATUS_FULLVUNAME> (<STATUS_VUNAME>)", for
                            ' example a full name followed by the login in parentheses.
                            StrReturn.Append("<lastsuser><![CDATA[")
                            StrReturn.Append(oRs.Fields("STATUS_FULLVUNAME").Value.ToString)
                            StrReturn.Append(" (")
                            StrReturn.Append(oRs.Fields("STATUS_VUNAME").Value.ToString)
                            StrReturn.Append(")")

                            StrReturn.Append("]]></lastsuser>")
                            StrReturn.Append("<a>")
                            ' AMOUNT is turned into a Double by AmountToDbl and rounded to three
                            ' decimals with Math.Round, which rounds half to even by default.
                            ' FormatIsoAmount then receives the currency code and the rounded
                            ' number. For example, a value converted to 12.3456 is passed as
                            ' 12.346.
                            StrReturn.Append(csmo.FormatIsoAmount(oRs.Fields("CURRENCY_AMOUNT").Value.ToString(), Math.Round(Me.AmountToDbl(oRs.Fields("AMOUNT").Value.ToString()), 3)))
                            StrReturn.Append("</a>")
                            StrReturn.Append("<dev>")
                            StrReturn.Append(oRs.Fields("CURRENCY_AMOUNT").Value.ToString())
                            StrReturn.Append("</dev>")
                            StrReturn.Append("<bicbnkcrean>")
                            StrReturn.Append(oRs.Fields("IDBIC").Value.ToString())
                            StrReturn.Append("</bicbnkcrean>")
                            StrReturn.Append("<cptecrean>")
                            ' The debited account is written as country code, IBAN key and account
                            ' number joined with no separator.
                            StrReturn.Append(oRs.Fields("CODEPAYS").Value.ToString())
                            StrReturn.Append(oRs.Fields("IBAN_KEY").Value.ToString())
                            StrReturn.Append(oRs.Fields("COMPTE").Value.ToString())
                            StrReturn.Append("</cptecrean>")
                            StrReturn.Append("<vdcrea>")
                            If GetThreadLocale() = 1033 Then
                                ' REC_DATE is formatted like STATUS_DATE, including seconds.
                                StrReturn.Append(CDate(oRs.Fields("REC_DATE").Value.ToString).ToString("MM/dd/yyyy HH:mm:ss"))
                            Else
                                StrReturn.Append(CDate(oRs.Fields("REC_DATE").Value.ToString).ToString("dd/MM/yyyy HH:mm:ss"))
                            End If

                            StrReturn.Append("</vdcrea>")
                            StrReturn.Append("</FormatToolTipVir>")

                        End If
                        ' Closing per row is needed because oRs is reassigned on the next row that
                        ' has a transfer id.
                        oRs.Close()
                        oRs = Nothing
                    End If
                    '< utility for tootlip on virement
                    StrReturn.Append("<benef_label><![CDATA[")
                    ' Beneficiary values come from the BENEF_TMP outer join and are empty strings
                    ' when no beneficiary matched.
                    StrReturn.Append(aValues.GetValue(10, iValues).ToString)
                    StrReturn.Append("]]></benef_label>")
                    StrReturn.Append("<FormatToolTipPay>")
                    StrReturn.Append("<benef_country><![CDATA[")
                    StrReturn.Append(aValues.GetValue(11, iValues).ToString)
                    StrReturn.Append("]]></benef_country>")
                    StrReturn.Append("<benef_bank_name><![CDATA[")
                    StrReturn.Append(aValues.GetValue(12, iValues).ToString)
                    StrReturn.Append("]]></benef_bank_name>")
                    StrReturn.Append("<benef_bank_country><![CDATA[")
                    StrReturn.Append(aValues.GetValue(13, iValues).ToString)
                    StrReturn.Append("]]></benef_bank_country>")
                    StrReturn.Append("<benef_bic_code><![CDATA[")
                    StrReturn.Append(aValues.GetValue(14, iValues).ToString)
                    StrReturn.Append("]]></benef_bic_code>")
                    StrReturn.Append("<benef_rib_type>")
                    StrReturn.Append(aValues.GetValue(15, iValues).ToString)
                    StrReturn.Append("</benef_rib_type>")
                    StrReturn.Append("<benef_town><![CDATA[")
                    StrReturn.Append(aValues.GetValue(16, iValues).ToString)
                    StrReturn.Append("]]></benef_town>")
                    StrReturn.Append("<benef_bank_town><![CDATA[")
                    StrReturn.Append(aValues.GetValue(17, iValues).ToString)
                    StrReturn.Append("]]></benef_bank_town>")
                    ' <benef_rib> concatenates the value at index 13, then GetIBANKeyAccount's
                    ' result for the RIB (18), index 13 and the BIC (14), then the RIB at index
                    ' 18, with no separators.
                    StrReturn.Append("<benef_rib><![CDATA[")
                    StrReturn.Append(aValues.GetValue(13, iValues).ToString)
                    StrReturn.Append(Me.GetIBANKeyAccount(aValues.GetValue(18, iValues).ToString, aValues.GetValue(13, iValues).ToString, aValues.GetValue(14, iValues).ToString))
                    StrReturn.Append(aValues.GetValue(18, iValues).ToString)
                    StrReturn.Append("]]></benef_rib>")
                    StrReturn.Append("</FormatToolTipPay>")


                    StrReturn.Append("<datecrea>")

                    ' DATECREA at index 19 always goes through CDate with seconds. A DBNull there
                    ' makes CDate throw, which ends the listing in the Catch with code [63000].
                    If GetThreadLocale() = 1033 Then
                        StrReturn.Append(CDate(aValues.GetValue(19, iValues)).ToString("MM/dd/yyyy HH:mm:ss"))
                    Else
                        StrReturn.Append(CDate(aValues.GetValue(19, iValues)).ToString("dd/MM/yyyy HH:mm:ss"))
                    End If

                    StrReturn.Append("</datecrea>")
                    StrReturn.Append("<inc>")
                    ' <inc> carries MDTEUTILSDDINC.CNT and is empty when the outer join found no
                    ' row.
                    StrReturn.Append(aValues.GetValue(20, iValues).ToString())
                    StrReturn.Append("</inc>")
                    StrReturn.Append("</row>")
                Next
                ' When the page query returns no rows, no <lstutil> element is written and the
                ' result holds only the pagination XML.
                StrReturn.Append("</lstutil>")

            Else
                'libère le recordset
                oRs = Nothing
            End If

            ' On the normal path the transaction is rolled back before the connection is closed;
            ' only reads happened, so nothing is lost.
            oCmd = Nothing

            'rollback de la transaction
            objConn.RollbackTrans()

            'fermeture de la connection
            objConn.Close()
            ' The result is assigned only after the connection is closed, so a failure while
            ' closing returns through the Catch instead.
            objConn = Nothing

            'affectation de la valeur de retour
            ImplList = StrReturn.ToString

        Catch oExcept As Exception
            'libère l'objet Db.Context
            Me.FreeDbContext(oRs, oCmd, objConn, iTransLevel)
            '-----------------------------------------------------
            'lève l'erreur, avec optionnellement l'erreur d'origine
            '-----------------------------------------------------
            If Not WriteStackTrace Then
                ' The first raise on this object includes the stack trace inside <!-- -->. It also
                ' sets WriteStackTrace, so later raises, such as outer handlers wrapping an inner
                ' error, add only their code and the message.
                WriteStackTrace = True
                RaiseComException("[63000]" & oExcept.Message & "<!--" & oExcept.StackTrace & "-->")
            Else
                RaiseComException("[63000]" & oExcept.Message)
            End If

        Finally
            ' Clears the builders, the fragment table and the currency object on both the normal
            ' and the failing path.
            strSQL = Nothing
            strSQLReturns = Nothing
            strSubSql = Nothing
            hshArgsException = Nothing
            csmo = Nothing

        End Try
    End Function

#End Region

#Region "View - Visualisation d'une utilisation de mandat"

    '*******************************************************
    ' Purpose: Récupération de la liste des utilisation de mandat
    ' Inputs: 
    '     p_strCurPage : numero de la page courante
    '     p_strPageSize : taille des pages (Nombre d'elements par pages)
    '     p_idMandat : Identifiant du mandat
    ' Outputs: 
    '   ImplView : chaine contenant le XML resultat
    ' Exceptions:
    '*******************************************************
    Public Function ImplView(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strIdMandat As String) As String

        ' ImplView returns an <mdte> header for one mandate: reference, ICS label, creditor name,
        ' debtor and label. After it come the pagination XML and a <lstutil> of that mandate's
        ' uses ordered by DATEUTIL ascending. No transaction is opened here, which is why
        ' FreeDbContext receives level 0 on failure.
        Dim StrReturn As New System.Text.StringBuilder("", 4096)
        Dim strSubSql As New System.Text.StringBuilder("", 512)
        Dim strSQL As New System.Text.StringBuilder("", 1024)
        Dim strSQLReturns As New System.Text.StringBuilder("", 1024)
        Dim objConn As Connection = New Connection
        ' The one command object runs, in order, the mandate header query, the count inside
        ' GetPagination, and the use list query.
        Dim oCmm As Command = New Command
        Dim oRs As Recordset = Nothing

        ' Indexes match the list query's SELECT: they are the same as ImplList up to 19, then 20
        ' is the concatenated ICS label and 21 is MDTEUTILSDDINC.CNT.
        Dim aValues As Array
        Dim iValues As Integer

        Dim bRight As Boolean 'Consultation de la fiche autorisée

        ' The empty result is set first, so an error raised before the final assignment leaves "".
        ImplView = ""

        Try
            'Ouverture de la connection
            Call InitCommand(oCmm, True)
            objConn.CursorLocation = CursorLocationEnum.adUseClient 'otherwise RecordCount returns -1
            objConn.Open(Dsn_Fi)
            Call InitConnection(objConn)
            oCmm.ActiveConnection = objConn
            'Récupération des droits de consultation (OUI / NON)
            bRight = Me.IsMdtAccess(Entity_Name, oCmm, "MASTERMDTE")
            If Not bRight Then
                'L'utilisateur n'a pas le droit de consultation
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If
            '--- Lancement de la première requete
            strSQLReturns.Append("SELECT MDTMASTER.REFERENCE,ENTITE.NOM,MDTMASTER.PAYEUR,BENEF.BENEF_LABEL")
            ' The ICS label is built with nested ODBC concat as COUNTRY, KEYCTRL, CODE, IDCREAN.
            ' This is the same order the import uses for <m_ics>, so both show an identifier the
            ' same way.
            strSQLReturns.Append(",{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS ICS_LABEL")
            strSQLReturns.Append(" FROM MDTMASTER ")
            strSQLReturns.Append(" LEFT OUTER JOIN ENTITE ON MDTMASTER.PAYE = ENTITE.VPNAME")
            ' The header joins the BENEF table on payer and entity only, whereas the use list
            ' below joins BENEF_TMP matched on the transfer id as well.
            strSQLReturns.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTMASTER.PAYEUR AND BENEF.VPNAME = MDTMASTER.VPNAME")
            strSQLReturns.Append(" LEFT OUTER JOIN ICS ON MDTMASTER.VPNAME = ICS.VPNAME AND ICS.IDICS = MDTMASTER.IDICS")
            strSQLReturns.Append(" WHERE MDTMASTER.VPNAME = '")
            strSQLReturns.Append(Me.Entity_Name)
            strSQLReturns.Append("' AND MDTMASTER.IDMANDAT = ")
            ' Val reads the leading numeric part of the text and CLng makes it an integer. "12abc"
            ' gives 12 and a non-numeric value gives 0, so the SQL literal here is always a
            ' number.
            strSQLReturns.Append(CLng(Val(p_strIdMandat)))

            'RAZ
            oCmm.CommandText = strSQLReturns.ToString()
            strSQLReturns.Remove(0, strSQLReturns.Length)
            ' If the mandate is not found, no <mdte> element is written but the use list is still
            ' built with the same id.
            oRs = oCmm.Execute
            '--- Remplissage du XML
            If Not oRs.EOF Then
                StrReturn.Append("<mdte>")
                StrReturn.Append("<ref><![CDATA[")
                ' StringBuilder.Append(Object) calls ToString, so null columns from the outer
                ' joins appear as empty CDATA sections.
                StrReturn.Append(oRs.Fields("REFERENCE").Value)
                StrReturn.Append("]]></ref>")
                StrReturn.Append("<ics><![CDATA[")
                StrReturn.Append(oRs.Fields("ICS_LABEL").Value)
                StrReturn.Append("]]></ics>")
                StrReturn.Append("<crean><![CDATA[")
                StrReturn.Append(oRs.Fields("NOM").Value)
                StrReturn.Append("]]></crean>")
                StrReturn.Append("<deb><![CDATA[")
                StrReturn.Append(oRs.Fields("PAYEUR").Value)
                ' The debtor is written as "<PAYEUR> - <BENEF_LABEL>"; with no beneficiary match
                ' it ends with " - ".
                StrReturn.Append(" - ")
                StrReturn.Append(oRs.Fields("BENEF_LABEL").Value)
                StrReturn.Append("]]></deb>")

                StrReturn.Append("</mdte>")
            End If

            ' The header recordset is closed before oRs is reused for the list query.
            oRs.Close()
            oRs = Nothing

            '--- Création du filtre
            '--- Mandant
            strSubSql.Append(" MDTEUTILSDD.VPNAME = '")
            strSubSql.Append(Me.Entity_Name)
            strSubSql.Append("'")
            strSubSql.Append(" AND MDTEUTILSDD.IDMANDAT = ")
            strSubSql.Append(CLng(Val(p_strIdMandat)))

            '--- Requete de comptage
            strSQL.Append("SELECT COUNT(*) AS NUMELMNT FROM MDTEUTILSDD")
            strSQL.Append(" LEFT OUTER JOIN ENTITE ON MDTEUTILSDD.PAYE = ENTITE.VPNAME")
            strSQL.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTEUTILSDD.PAYEUR AND BENEF.VPNAME = MDTEUTILSDD.VPNAME")
            strSQL.Append(" WHERE ")
            strSQL.Append(strSubSql.ToString)

            '--- Requete principale
            strSQLReturns.Append("SELECT MDTEUTILSDD.IDMANDAT,MDTEUTILSDD.REFERENCE,MDTEUTILSDD.SCHEMASDD,MDTEUTILSDD.PAYE,ENTITE.NOM,MDTEUTILSDD.PAYEUR,MDTEUTILSDD.SEQ,MDTEUTILSDD.DATEUTIL,MDTEUTILSDD.REFTRN,MDTEUTILSDD.IDTRSVIR,BENEF.BENEF_LABEL,")
            strSQLReturns.Append("BENEF.BENEF_COUNTRY,BENEF.BENEF_BANK_NAME,")
            strSQLReturns.Append("BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_BIC_CODE,")
            strSQLReturns.Append("BENEF.BENEF_RIB_TYPE,BENEF.BENEF_TOWN,")
            ' The ICS label is selected again per row and lands at index 20, which puts CNT at
            ' index 21.
            strSQLReturns.Append("BENEF.BENEF_BANK_TOWN,BENEF.BENEF_RIB,MDTEUTILSDD.DATECREA,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)},MDTEUTILSDDINC.CNT")
            strSQLReturns.Append(" FROM MDTEUTILSDD ")
            strSQLReturns.Append(" LEFT OUTER JOIN ENTITE ON MDTEUTILSDD.PAYE = ENTITE.VPNAME")
            strSQLReturns.Append(" LEFT OUTER JOIN BENEF_TMP BENEF ON BENEF.BENEF_NAME = MDTEUTILSDD.PAYEUR AND BENEF.VPNAME = MDTEUTILSDD.VPNAME AND BENEF.IDTRSVIRPROD = MDTEUTILSDD.IDTRSVIR")
            strSQLReturns.Append(" LEFT OUTER JOIN ICS ON MDTEUTILSDD.VPNAME = ICS.VPNAME AND ICS.IDICS = MDTEUTILSDD.IDICS")
            strSQLReturns.Append(" LEFT OUTER JOIN MDTEUTILSDDINC ON MDTEUTILSDD.VPNAME = MDTEUTILSDDINC.VPNAME AND MDTEUTILSDDINC.IDTRSVIR = MDTEUTILSDD.IDTRSVIR")
            strSQLReturns.Append(" WHERE ")
            strSQLReturns.Append(strSubSql.ToString())

            ' No LimiteRow is applied here: the whole ordered result set is fetched and the page
            ' is cut out on the client below.
            strSQLReturns.Append(" ORDER BY MDTEUTILSDD.DATEUTIL ASC")


            '--- Lancement de la requete
            StrReturn.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, strSQL.ToString, oCmm, ""))
            ' GetPagination has already appended its XML after the header, so the list follows it.
            oCmm.CommandText = strSQLReturns.ToString()
            strSQLReturns.Remove(0, strSQLReturns.Length)
            oRs = oCmm.Execute

            'Remplissage du XML
            If Not oRs.EOF Then
                'Positionne le Recordset
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    ' Paging on the client: Move skips (page - 1) × size rows and GetRows reads at
                    ' most size rows. For page 3 with size 20, Move(40) is followed by
                    ' GetRows(20), giving rows 41 to 60 or fewer at the end. With no current page
                    ' the read starts at the first row.
                    oRs.Move(((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize)))
                    aValues = oRs.GetRows(CInt(p_strPageSize))
                Else
                    ' There is no default page size in this method. CInt of an empty or
                    ' non-numeric page size throws, which ends in the Catch with code [63001].
                    aValues = oRs.GetRows(CInt(p_strPageSize))
                End If
                'libère le recordset
                oRs.Close()
                oRs = Nothing

                ' Rows use the same element layout as ImplList, without the transfer tooltip and
                ' with an extra <ics> element.
                StrReturn.Append("<lstutil>")
                For iValues = 0 To aValues.GetLength(1) - 1
                    StrReturn.Append("<row>")
                    StrReturn.Append("<id>")
                    StrReturn.Append(aValues.GetValue(0, iValues).ToString)
                    StrReturn.Append("</id>")
                    StrReturn.Append("<ref><![CDATA[")
                    StrReturn.Append(aValues.GetValue(1, iValues).ToString)
                    StrReturn.Append("]]></ref>")
                    StrReturn.Append("<sch><![CDATA[")
                    StrReturn.Append(aValues.GetValue(2, iValues).ToString)
                    StrReturn.Append("]]></sch>")
                    StrReturn.Append("<paye><![CDATA[")
                    StrReturn.Append(aValues.GetValue(3, iValues).ToString)
                    StrReturn.Append("]]></paye>")
                    StrReturn.Append("<npaye><![CDATA[")
                    StrReturn.Append(aValues.GetValue(4, iValues).ToString)
                    StrReturn.Append("]]></npaye>")
                    StrReturn.Append("<payeur><![CDATA[")
                    StrReturn.Append(aValues.GetValue(5, iValues).ToString)
                    StrReturn.Append("]]></payeur>")
                    StrReturn.Append("<seq>")
                    StrReturn.Append(aValues.GetValue(6, iValues).ToString)
                    StrReturn.Append("</seq>")


                    StrReturn.Append("<dateutil>")
                    ' As in ImplList, <dateutil> stays empty when the value at index 6 is DBNull.
                    ' Otherwise index 7 is written month-first for locale 1033 and day-first for
                    ' any other locale.
                    If aValues.GetValue(6, iValues) IsNot System.DBNull.Value Then
                        If GetThreadLocale() = 1033 Then
                            StrReturn.Append(CDate(aValues.GetValue(7, iValues)).ToString("MM/dd/yyyy"))
                        Else
                            StrReturn.Append(CDate(aValues.GetValue(7, iValues)).ToString("dd/MM/yyyy"))
                        End If
                    End If

                    StrReturn.Append("</dateutil>")
                    StrReturn.Append("<reftrn><![CDATA[")
                    StrReturn.Append(aValues.GetValue(8, iValues).ToString)
                    StrReturn.Append("]]></reftrn>")
                    StrReturn.Append("<idtrs>")
                    StrReturn.Append(aValues.GetValue(9, iValues).ToString)
                    StrReturn.Append("</idtrs>")

                    StrReturn.Append("<benef_label><![CDATA[")
                    StrReturn.Append(aValues.GetValue(10, iValues).ToString)
                    StrReturn.Append("]]></benef_label>")
                    StrReturn.Append("<FormatToolTipPay>")
                    StrReturn.Append("<benef_country><![CDATA[")
                    StrReturn.Append(aValues.GetValue(11, iValues).ToString)
                    StrReturn.Append("]]></benef_country>")
                    StrReturn.Append("<benef_bank_name><![CDATA[")
                    StrReturn.Append(aValues.GetValue(12, iValues).ToString)
                    StrReturn.Append("]]></benef_bank_name>")
                    StrReturn.Append("<benef_bank_country><![CDATA[")
                    StrReturn.Append(aValues.GetValue(13, iValues).ToString)
                    StrReturn.Append("]]></benef_bank_country>")
                    StrReturn.Append("<benef_bic_code><![CDATA[")
                    StrReturn.Append(aValues.GetValue(14, iValues).ToString)
                    StrReturn.Append("]]></benef_bic_code>")
                    StrReturn.Append("<benef_rib_type>")
                    StrReturn.Append(aValues.GetValue(15, iValues).ToString)
                    StrReturn.Append("</benef_rib_type>")
                    StrReturn.Append("<benef_town><![CDATA[")
                    StrReturn.Append(aValues.GetValue(16, iValues).ToString)
                    StrReturn.Append("]]></benef_town>")
                    StrReturn.Append("<benef_bank_town><![CDATA[")
                    StrReturn.Append(aValues.GetValue(17, iValues).ToString)
                    StrReturn.Append("]]></benef_bank_town>")
                    StrReturn.Append("<benef_rib><![CDATA[")
                    ' <benef_rib> is built the same way as in ImplList, from indexes 13, 18 and 14
                    ' and the GetIBANKeyAccount result.
                    StrReturn.Append(aValues.GetValue(13, iValues).ToString)
                    StrReturn.Append(Me.GetIBANKeyAccount(aValues.GetValue(18, iValues).ToString, aValues.GetValue(13, iValues).ToString, aValues.GetValue(14, iValues).ToString))
                    StrReturn.Append(aValues.GetValue(18, iValues).ToString)
                    StrReturn.Append("]]></benef_rib>")
                    StrReturn.Append("</FormatToolTipPay>")
                    '---


                    StrReturn.Append("<datecrea>")

                    ' DATECREA is required here too: a DBNull at index 19 makes CDate throw and
                    ' the view fails with code [63001].
                    If GetThreadLocale() = 1033 Then
                        StrReturn.Append(CDate(aValues.GetValue(19, iValues)).ToString("MM/dd/yyyy HH:mm:ss"))
                    Else
                        StrReturn.Append(CDate(aValues.GetValue(19, iValues)).ToString("dd/MM/yyyy HH:mm:ss"))
                    End If

                    StrReturn.Append("</datecrea>")

                    ' <ics> repeats the concatenated ICS label for each row.
                    StrReturn.Append("<ics><![CDATA[")
                    StrReturn.Append(aValues.GetValue(20, iValues).ToString)
                    StrReturn.Append("]]></ics>")

                    StrReturn.Append("<inc>")
                    StrReturn.Append(aValues.GetValue(21, iValues).ToString())
                    StrReturn.Append("</inc>")

                    StrReturn.Append("</row>")
                Next
                StrReturn.Append("</lstutil>")

            Else
                oRs = Nothing
            End If
            ' On the normal path the connection is closed directly, since no transaction was
            ' begun.
            oCmm = Nothing
            '--- Fermeture de la connection
            objConn.Close()
            objConn = Nothing
            '--- Affectation de la valeur de retour
            ImplView = StrReturn.ToString()

        Catch oExcept As Exception

            '--- libère l'objet Db.Context
            Call Me.FreeDbContext(oRs, oCmm, objConn, 0)

            '--- lève l'erreur, avec optionnellement l'erreur d'origine
            If Not WriteStackTrace Then
                ' This uses the same stack-trace flag handling as ImplList, with code [63001].
                WriteStackTrace = True
                RaiseComException("[63001]" & oExcept.Message & "<!--" & oExcept.StackTrace & "-->")
            Else
                RaiseComException("[63001]" & oExcept.Message)
            End If

        Finally

            ' Clears the builders on both paths.
            strSQL = Nothing
            strSQLReturns = Nothing
            strSubSql = Nothing

        End Try
    End Function

#End Region

#Region "Import - Import des utilisations de mandat"

    '*******************************************************
    ' Purpose: Import effectif des utilisations de mandat
    ' Inputs: 
    '   p_strXmlFile : Fichier Xml à importer en base de données
    ' Outputs: 
    '   p_strRptRejectFile : Fichier de de rejets (nom du fichier)
    '   p_strRptSuccessFile : Fichier de succès (nom du fichier)
    '   p_iNbOfCrea : Nombre d'elements créés
    '   p_iNbOfMod : Nombre d'éléments modifiés
    '   p_iNbOfRej : Nombre d'elements Rejetés
    ' Exceptions:
    '*******************************************************
    Public Function ImplImport(ByVal p_strRptRejectFile As String, _
                               ByVal p_strRptSuccessFile As String, _
                               ByRef p_iNbOfCrea As Integer, _
                               ByRef p_iNbOfMod As Integer, _
                               ByRef p_iNbOfRej As Integer, _
                               ByVal p_strXmlFile As String) As Boolean

        ' ImplImport writes two report files. Each starts with an XML declaration and <root>, and
        ' gets one entry per rejected or accepted record; </root> is written only when the loop
        ' finishes.
        Dim hwdRptRejectFile As StreamWriter = Nothing
        Dim hwdRptSuccessFile As StreamWriter = Nothing

        ' One document object is reused for every record and emptied with RemoveAll before the
        ' next one is loaded.
        Dim objXmlDoc As XmlDocument = Nothing    ' Noeud contenant le fichier XML à importer
        Dim bBlocTransactionOk As Boolean

        ' Holds the header plus the current <use> fragment wrapped in <use_mandate_list>, rebuilt
        ' for each record.
        Dim strTmpBloctransaction As New System.Text.StringBuilder("", 8192)
        ' Holds the current <use> fragment text returned by FastXmlFile; an empty value ends the
        ' loop.
        Dim strSubBloctransaction As Object = Nothing
        Dim strXSD As String                ' Nom du fichier XML SCHEMA

        ' A value of 1 means the whole import runs in one transaction begun before the loop; any
        ' other value means one transaction per record. It is set to 0 at the start of the Try
        ' block.
        Dim intNbBloc As Integer            ' Nombre d'enregistrements traités en bloc
        ' Set by m_CtrlUtil: 1 inserts a new MDTEUTIL row, 2 updates the existing one. It is reset
        ' to 0 before each record.
        Dim intMode As Integer              ' Type de requete ( 1:creation , 2:modification)
        ' The record number within the file, starting at 1. It is used as the r attribute in both
        ' reports and to alternate the row classes.
        Dim intI As Integer
        Dim intAnswer As Integer
        Dim oXml As SERVEROBRLib.FastXmlFile = Nothing

        Dim oConn As Connection = New Connection
        Dim oCmd As Command = New Command
        Dim strXmlHeader As String = Nothing
        Dim blnPurge As Boolean
        ' Both tables are created once and reused for every record. m_GetUtilValue adds the keys
        ' on its first call and only overwrites values afterwards, so keys persist across records.
        Dim hshUtilVal As New Hashtable(50)               ' Table de hachage contenant les valeur des utilisations de mandat
        Dim hshUtilType As New Hashtable(50)              ' Table de hachage contenant le type des utilisations de mandat
        ' Set when the single-transaction mode rolls everything back, so the final CommitTrans is
        ' skipped.
        Dim bRollbackTrans As Boolean = False

        '--- Niveau d'isolation
        Dim iTransLevel As Integer = 0

        ' Set before anything can fail; every failure path ends in RaiseComException.
        ImplImport = True

        Try
            intNbBloc = 0
            ' File.CreateText overwrites any existing file and writes UTF-8, matching the encoding
            ' named in the header line.
            hwdRptRejectFile = File.CreateText(p_strRptRejectFile)
            hwdRptSuccessFile = File.CreateText(p_strRptSuccessFile)

            ' With AutoFlush each WriteLine reaches the file at once, so entries written before a
            ' failure remain in the reports.
            hwdRptRejectFile.AutoFlush = True
            hwdRptSuccessFile.AutoFlush = True

            hwdRptRejectFile.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?><root>")
            hwdRptSuccessFile.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?><root>")

            objXmlDoc = New XmlDocument
            ' With no resolver, LoadXml does not fetch external resources referenced by a record
            ' fragment.
            objXmlDoc.XmlResolver = Nothing

            oXml = New SERVEROBRLib.FastXmlFile
            ' SetDoc receives the path of the file to import. FirstXMLValue("use") returns the
            ' text of the first <use> element, and NextXMLValue returns the following ones.
            oXml.SetDoc(p_strXmlFile)
            strSubBloctransaction = oXml.FirstXMLValue("use")

            'Ouverture de la connection
            Call InitCommand(oCmd, True)
            ' The connection is opened and checked only after the report files exist, so an access
            ' failure still leaves two created report files.
            oConn.CursorLocation = CursorLocationEnum.adUseClient 'other wise recordcount returns -1
            oConn.Open(Dsn_Fi)
            Call InitConnection(oConn)

            ' The same command object is passed through RecordUtil to every query and statement of
            ' the import.
            oCmd.ActiveConnection = oConn

            'Vérification de l'accès du mandant
            If Not IsMdtAccess(Entity_Name, oCmd, "MASTERMDTE") Then
                'L'utilisateur n'a pas le droit de consulter la table
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' Single-transaction mode starts its one transaction here, before any record is read.
            If intNbBloc = 1 Then
                'Nouveau traitement. Début de la transaction
                iTransLevel = oConn.BeginTrans()
            End If

            'Initialisation
            intI = 1
            ' The counters are ByRef outputs, reset before the first record and then incremented
            ' by the reject, insert and update steps.
            p_iNbOfCrea = 0
            p_iNbOfMod = 0
            p_iNbOfRej = 0

            'Lecture du fichier XML
            strXmlHeader = oXml.XMLHeader.ToString

            ' Each pass handles one <use> record: wrap it, extract the values, check and store it,
            ' commit or roll back, report it, then fetch the next fragment.
            Do While Not String.IsNullOrEmpty(strSubBloctransaction.ToString)
                'Si le nombre de enregistrement à traiter en bloc est égal à 1, alors
                'démarrage d'une transaction - opération n'est réalisée que si la transaction ceci 
                'est réalisé pour ne pas bloquer la table MDTEUTIL (bloc de 1000 instruction)
                'précédente n'est pas encore démarrée

                If intNbBloc <> 1 Then iTransLevel = oConn.BeginTrans()

                ' The record counts as failed unless RecordUtil sets this flag to True.
                bBlocTransactionOk = False
                intMode = 0
                ' The fragment is wrapped as header + "<use_mandate_list>" + "<use>…</use>" +
                ' "</use_mandate_list>". This gives the XPath expressions used by m_GetUtilValue
                ' and m_UtilRptRej a single root to start from.
                strTmpBloctransaction.Append(strXmlHeader)
                strTmpBloctransaction.Append("<use_mandate_list>")
                strTmpBloctransaction.Append(strSubBloctransaction.ToString)
                strTmpBloctransaction.Append("</use_mandate_list>")
                objXmlDoc.LoadXml(strTmpBloctransaction.ToString)

                ' An error in one record is caught here. The record is reported as rejected and,
                ' in per-record mode, the loop continues with the next record.
                Try

                    '*******************************************************
                    'Récupération de la valeur des variables
                    '*******************************************************
                    Call m_GetUtilValue(hshUtilVal, objXmlDoc, hshUtilType)

                    '*******************************************************
                    'Contrôle et chargement des données dans la base de données
                    '*******************************************************
                    Call RecordUtil(oCmd, hwdRptRejectFile, bBlocTransactionOk, intI, hshUtilVal, hshUtilType, intMode, p_iNbOfCrea, p_iNbOfRej, p_iNbOfMod)

                    'commit ou rollback de la transaction (suivant la valeur de bBlocTransactionOk)
                    If bBlocTransactionOk Then
                        'commit de la transaction
                        If intNbBloc <> 1 Then oConn.CommitTrans()

                        ' The success entry is written only after the commit, using the mode
                        ' chosen by m_CtrlUtil, so the file lists only records whose changes were
                        ' kept.
                        Call Me.m_GenXmlRptUtilSuccess(hshUtilVal, hwdRptSuccessFile, intI, intMode)
                    Else
                        'rollback de la transaction
                        If intNbBloc <> 1 Then oConn.RollbackTrans()

                        ' In single-transaction mode a rejected record stops the import. The
                        ' insert and update counters are reset, the whole transaction is rolled
                        ' back and the loop is left. The reject counter keeps its value.
                        If intNbBloc = 1 Then
                            '--------------------------------------------------------
                            'Erreur bloquante. Traitement interrompu, rollback global
                            '--------------------------------------------------------
                            p_iNbOfCrea = 0
                            p_iNbOfMod = 0
                            oConn.RollbackTrans()
                            bRollbackTrans = True
                            Exit Do
                        End If


                    End If

                Catch excp As Exception

                    Try
                        ' This reject entry is read straight from the XML document because the
                        ' hash values may be incomplete after an error. If writing it fails, the
                        ' original message goes to the event log instead, and the record is not
                        ' counted as a reject.
                        Call m_UtilRptRej(objXmlDoc, hwdRptRejectFile, intI, "IDS_ERREUR_DE_R", excp.Message, p_iNbOfRej)
                    Catch e As Exception
                        'Ecriture des logs win
                        Call Me.WriteEventLog("LIAI", excp.Message, EventLogEntryType.Warning)
                    End Try

                    'rollback de la transaction
                    If intNbBloc <> 1 Then oConn.RollbackTrans()

                    ' This is the same all-or-nothing stop as above, reached when the record
                    ' raised an error instead of failing its checks.
                    If intNbBloc = 1 Then
                        '--------------------------------------------------------
                        'Erreur bloquante. Traitement interrompu, rollback global
                        '--------------------------------------------------------
                        p_iNbOfCrea = 0
                        p_iNbOfMod = 0
                        oConn.RollbackTrans()
                        bRollbackTrans = True
                        Exit Do
                    End If

                End Try

                ' Cleared before the next fragment is fetched. intI grows for every record,
                ' accepted or rejected, so r always matches the record's position in the file.
                strTmpBloctransaction.Remove(0, strTmpBloctransaction.Length)
                objXmlDoc.RemoveAll()
                strSubBloctransaction = Nothing
                strSubBloctransaction = oXml.NextXMLValue
                intI = intI + 1
            Loop
            'Génération de l'entête

            hwdRptSuccessFile.WriteLine("</root>")
            hwdRptRejectFile.WriteLine("</root>")

            ' Both report files are closed before the final commit in single-transaction mode.
            hwdRptRejectFile.Close()
            hwdRptRejectFile.Dispose()

            hwdRptSuccessFile.Close()
            hwdRptSuccessFile.Dispose()

            ' Single-transaction mode commits once at the end, unless a rejected record already
            ' rolled everything back.
            If intNbBloc = 1 Then
                'Fin du traitement
                If Not bRollbackTrans Then
                    oConn.CommitTrans()
                End If
            End If

            'libère la mémoire
            oCmd = Nothing

            'Ferme la connection
            oConn.Close()
            oConn = Nothing

            ' Success is returned after the connection is closed; rejected records do not change
            ' the return value.
            ImplImport = True
            Exit Function

        Catch exc As Exception
            ' An empty recordset variable is used only to fill FreeDbContext's recordset argument.
            Dim rs As Recordset = Nothing

            '----------------------------------------------------
            'Nettoyage des connexions
            '----------------------------------------------------
            Call Me.FreeDbContext(rs, oCmd, oConn, iTransLevel)

            'Lève l'erreur 

            If Not WriteStackTrace Then
                ' Uses the stack-trace flag as elsewhere, with code [63002]. Errors that already
                ' carry an inner code arrive here with that code inside the message.
                WriteStackTrace = True
                RaiseComException("[63002]" & exc.Message & "<!--" & exc.StackTrace & "-->")
            Else
                RaiseComException("[63002]" & exc.Message)
            End If
        Finally
            ' On the exception path the writers were never closed, so they are disposed here.
            ' Disposing an already closed StreamWriter again has no effect.
            If Not hwdRptRejectFile Is Nothing Then
                hwdRptRejectFile.Dispose()
                hwdRptRejectFile = Nothing
            End If
            If Not hwdRptSuccessFile Is Nothing Then
                hwdRptSuccessFile.Dispose()
                hwdRptSuccessFile = Nothing
            End If
            ' Drops the per-import tables, buffers and the file reader on every exit.
            hshUtilVal = Nothing
            hshUtilType = Nothing

            strSubBloctransaction = Nothing
            strTmpBloctransaction = Nothing

            oXml = Nothing

        End Try

    End Function

    '*******************************************************
    ' Purpose: Récupération des informations de création/mise à jours des utilisations de mandat
    ' Inputs: 
    '     p_objXmlDoc : document XML 
    '     p_oHashUtilType : table de hachage contenant les types des valeurs 
    ' Outputs: 
    '     p_oHashUtilValue : table de hachage contenant les valeurs 
    '*******************************************************
    Private Sub m_GetUtilValue(ByRef p_oHashUtilValue As Hashtable, _
                               ByRef p_objXmlDoc As XmlDocument, _
                               ByRef p_oHashUtilType As Hashtable)

        ' m_GetUtilValue fills the value table from the current record's document. The first call
        ' adds every key together with its type name. Later calls only overwrite values, because
        ' Hashtable.Add throws on a key that already exists.
        Try
            ' A non-empty table means an earlier record already created the keys and types.
            If p_oHashUtilValue.Count > 0 Then
                ' IDICS and IDMANDAT are reset so each record's values are looked up afresh by
                ' m_CtrlUtil.
                p_oHashUtilValue("IDICS") = ""
                p_oHashUtilValue("IDMANDAT") = ""
                ' SetTagValue receives the key, the XPath under //use_mandate_list/use, the
                ' document, and True here versus False in the first-call branch.
                SetTagValue(p_oHashUtilValue, "COUNTRY", "//use_mandate_list/use/mandate/ics/country", p_objXmlDoc, True)
                SetTagValue(p_oHashUtilValue, "KEYCTRL", "//use_mandate_list/use/mandate/ics/key", p_objXmlDoc, True)
                SetTagValue(p_oHashUtilValue, "CODE", "//use_mandate_list/use/mandate/ics/business_code", p_objXmlDoc, True)
                SetTagValue(p_oHashUtilValue, "IDCREAN", "//use_mandate_list/use/mandate/ics/id_ics", p_objXmlDoc, True)
                SetTagValue(p_oHashUtilValue, "REFERENCE", "//use_mandate_list/use/mandate/rum", p_objXmlDoc, True)
                SetTagValue(p_oHashUtilValue, "SEQ", "//use_mandate_list/use/transaction/sequence", p_objXmlDoc, True)
                SetTagValue(p_oHashUtilValue, "REFTRN", "//use_mandate_list/use/transaction/reference", p_objXmlDoc, True)
                SetTagValue(p_oHashUtilValue, "DATEUTIL", "//use_mandate_list/use/transaction/date", p_objXmlDoc, True)
                SetTagValue(p_oHashUtilValue, "DATECREA", "//use_mandate_list/use/transaction/date_crea", p_objXmlDoc, True)

            Else
                ' IDICS and IDMANDAT start empty. m_CtrlUtil fills them from the ICS and MDTMASTER
                ' lookups.
                p_oHashUtilValue.Add("IDICS", "")
                p_oHashUtilType.Add("IDICS", "INTEGER")
                p_oHashUtilValue.Add("IDMANDAT", "")
                p_oHashUtilType.Add("IDMANDAT", "INTEGER")

                SetTagValue(p_oHashUtilValue, "COUNTRY", "//use_mandate_list/use/mandate/ics/country", p_objXmlDoc, False)
                p_oHashUtilType.Add("COUNTRY", "STRING")
                SetTagValue(p_oHashUtilValue, "KEYCTRL", "//use_mandate_list/use/mandate/ics/key", p_objXmlDoc, False)
                p_oHashUtilType.Add("KEYCTRL", "STRING")
                SetTagValue(p_oHashUtilValue, "CODE", "//use_mandate_list/use/mandate/ics/business_code", p_objXmlDoc, False)
                p_oHashUtilType.Add("CODE", "STRING")
                SetTagValue(p_oHashUtilValue, "IDCREAN", "//use_mandate_list/use/mandate/ics/id_ics", p_objXmlDoc, False)
                p_oHashUtilType.Add("IDCREAN", "STRING")
                SetTagValue(p_oHashUtilValue, "REFERENCE", "//use_mandate_list/use/mandate/rum", p_objXmlDoc, False)
                p_oHashUtilType.Add("REFERENCE", "STRING")
                SetTagValue(p_oHashUtilValue, "SEQ", "//use_mandate_list/use/transaction/sequence", p_objXmlDoc, False)
                ' SEQ is typed INTEGER even though the file holds a code word. m_CtrlUtil replaces
                ' it with a digit before FormatValue sees it.
                p_oHashUtilType.Add("SEQ", "INTEGER")
                SetTagValue(p_oHashUtilValue, "REFTRN", "//use_mandate_list/use/transaction/reference", p_objXmlDoc, False)
                p_oHashUtilType.Add("REFTRN", "STRING")
                SetTagValue(p_oHashUtilValue, "DATEUTIL", "//use_mandate_list/use/transaction/date", p_objXmlDoc, False)
                ' DATEUTIL is typed DATE and DATECREA DATETIME. These type names are what
                ' m_ImpUtilInDatabase passes to FormatValue.
                p_oHashUtilType.Add("DATEUTIL", "DATE")
                SetTagValue(p_oHashUtilValue, "DATECREA", "//use_mandate_list/use/transaction/date_crea", p_objXmlDoc, False)
                p_oHashUtilType.Add("DATECREA", "DATETIME")

                ' The user and entity are added only on the first call, so they stay the same for
                ' the rest of the import.
                p_oHashUtilValue.Add("VUNAME", User_Name)
                p_oHashUtilType.Add("VUNAME", "STRING")
                p_oHashUtilValue.Add("VPNAME", Entity_Name)
                p_oHashUtilType.Add("VPNAME", "STRING")


            End If

        Catch excp As Exception
            '-----------------------------------------------------
            'lève l'erreur, avec optionnellement l'erreur d'origine
            '-----------------------------------------------------
            If Not WriteStackTrace Then
                ' Uses the stack-trace flag as elsewhere, with code [63003].
                WriteStackTrace = True
                RaiseComException("[63003]" & excp.Message & "<!--" & excp.StackTrace & "-->")
            Else
                RaiseComException("[63003]" & excp.Message)
            End If
        End Try

    End Sub

    '*******************************************************
    ' Purpose: Récupération des informations de création/mise à jours des utilisations de mandat
    ' Inputs: 
    '   p_oHashUtilParam : Table de hachage contenant les valeurs
    '   p_hwdRptRejectFile : Fichier de rejets
    '   p_oCmd : Command ( transaction SQL)
    '   p_iMode: mode d'entrée de la requete (1 : création , 2 : mise à jour )
    '   p_intI : Index dans le fichier XML
    '   p_blnSuccess : Variable de retour de l'opération
    '   p_iNbOfRej : nb de rejets
    '   p_iNbOfMod nb de modifs
    '   p_iNbOfCrea nb de créés
    ' Outputs: 
    '   True si Ok, False sinon
    ' Exceptions:
    '*******************************************************
    Public Sub RecordUtil(ByRef p_oCmd As Command, _
                          ByRef p_hwdRptRejectFile As StreamWriter, _
                          ByRef p_blnSuccess As Boolean, _
                          ByVal p_intI As Integer, _
                          ByRef p_oHashUtilValue As Hashtable, _
                          ByRef p_oHashUtilType As Hashtable, _
                          ByRef p_iMode As Integer, _
                          ByRef p_iNbOfCrea As Integer, _
                          ByRef p_iNbOfRej As Integer, _
                          ByRef p_iNbOfMod As Integer)

        ' RecordUtil runs the checks first and the database write only if they pass. p_blnSuccess
        ' tells the caller whether to commit or roll back the record, and p_iMode carries the
        ' insert or update choice back for the success report.
        Try
            ' m_CtrlUtil writes its own reject entry and counts it before returning False.
            p_blnSuccess = m_CtrlUtil(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, p_oCmd, p_iMode, p_iNbOfRej)

            ' When the write is skipped, no row is changed and the caller rolls back the record's
            ' transaction.
            If p_blnSuccess Then
                'Chargement dans la base de données
                p_blnSuccess = m_ImpUtilInDatabase(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, p_oCmd, p_iMode, p_oHashUtilType, p_iNbOfCrea, p_iNbOfMod)
            End If

        Catch excp As Exception
            '-----------------------------------------------------
            'lève l'erreur, avec optionnellement l'erreur d'origine
            '-----------------------------------------------------
            If Not WriteStackTrace Then
                ' Uses the stack-trace flag as elsewhere, with code [63004].
                WriteStackTrace = True
                RaiseComException("[63004]" & excp.Message & "<!--" & excp.StackTrace & "-->")
            Else
                RaiseComException("[63004]" & excp.Message)
            End If
        End Try


    End Sub

    '*******************************************************
    ' Purpose: Contrôle des informations importées pour UTILISATION DE MANDAT (passed 'au format technique) :
    '              - Chargement de l'identifiant du contrat correspondante (IDICS)
    '              -Contrôle que le DebId existe
    '              -Contrôle que IdEnv correspond à un TMA déjà créé (TEPHASMDT)
    ' Inputs: 
    '     p_oHashUtilValue : Table de hachage contenant les valeurs
    '     p_oCmd : Command ( transaction SQL)
    '     p_iMode: mode d'entrée de la requete (1 : création , 2 : mise à jour )
    '     p_hwdRptRejectFile : Fichier de rejets
    '     p_intI : Index courant
    '     p_iNbOfRej : Nb de rejets
    ' Outputs: True si ok, false sinon
    ' Exceptions:
    '*******************************************************
    Private Function m_CtrlUtil(ByRef p_oHashUtilValue As Hashtable, _
                                ByRef p_hwdRptRejectFile As StreamWriter, _
                                ByVal p_intI As Integer, _
                                ByRef p_oCmd As Command, _
                                ByRef p_iMode As Integer, _
                                ByRef p_iNbOfRej As Integer) As Boolean

        ' m_CtrlUtil checks a record in this order, and each failure writes one reject entry and
        ' returns False. First the ICS lookup (IDS_IMP_MDTE_ERR33), then the mandate lookup
        ' (IDS_IMPMANDAT_ERR2), a non-empty REFTRN (ERR1), a valid DATEUTIL (ERR2), a well-formed
        ' DATECREA (ERR5), and a non-empty and known SEQ (ERR3, ERR4). Finally an existing
        ' matching use chooses update mode.
        Dim strTmp As String
        Dim hdl As New System.Text.StringBuilder("", 256)
        Dim rs As Recordset = Nothing

        ' Stays False on every early exit, so the caller rolls back.
        m_CtrlUtil = False

        Try
            'Contrôle qu'il existe un contrat correspondant au couple code SDD etc  aux codes fournis
            '(le mandataire sauvegarde l'identifiant du contrat dans MDTEMASTER)
            'Vérification de l'existence du couple Code SDD , Code Client
            '-------------------------------------------------------------
            hdl.Append("Select IDICS from ICS where IDCREAN = N'")
            ' Single quotes are doubled and spaces trimmed. The N prefix marks the literal as
            ' Unicode text.
            hdl.Append(p_oHashUtilValue.Item("IDCREAN").ToString().Replace("'", "''").Trim)
            hdl.Append("' AND COUNTRY = N'")
            hdl.Append(p_oHashUtilValue.Item("COUNTRY").ToString().Replace("'", "''").Trim)
            hdl.Append("' AND KEYCTRL = N'")
            hdl.Append(p_oHashUtilValue.Item("KEYCTRL").ToString().Replace("'", "''").Trim)
            hdl.Append("' AND CODE = N'")
            hdl.Append(p_oHashUtilValue.Item("CODE").ToString().Replace("'", "''").Trim)
            ' The ICS lookup is also limited to the current entity.
            hdl.Append("' and VPNAME = '")
            hdl.Append(Entity_Name)
            hdl.Append("'")

            ' If a lookup query fails, the record is reported as rejected with the database
            ' message instead of aborting the import.
            Try
                p_oCmd.CommandText = hdl.ToString()
                hdl.Remove(0, hdl.Length)
                rs = p_oCmd.Execute
            Catch excp As Exception
                Call m_UtilRptRej(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", excp.Message, p_iNbOfRej)
                Call Me.FreeDbContext(rs, Nothing, Nothing, 0)
                Exit Function
            End Try

            ' The first matching ICS row is used; its id is stored as text for the mandate lookup.
            If Not rs.EOF Then
                p_oHashUtilValue.Item("IDICS") = rs.Fields("IDICS").Value.ToString()
            Else
                '-----------------------------------------------------
                'Erreur contrat invalide
                '-----------------------------------------------------
                Call m_UtilRptRej(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR33", "", p_iNbOfRej)
                Call Me.FreeDbContext(rs, Nothing, Nothing, 0)
                Exit Function
            End If

            ' Each recordset is released before hdl and the command are reused for the next query.
            Call Me.FreeDbContext(rs, Nothing, Nothing, 0)

            '-------------------------------------------------------------
            'Vérification de l'existence du mandat
            '-------------------------------------------------------------
            hdl.Append("Select IDMANDAT from MDTMASTER where REFERENCE = N'")
            ' The mandate is identified by its reference together with the ICS id just found,
            ' within the current entity.
            hdl.Append(p_oHashUtilValue.Item("REFERENCE").ToString().Replace("'", "''").Trim)
            hdl.Append("' AND IDICS = ")
            ' IDICS was read from the database, so it is appended without quotes.
            hdl.Append(p_oHashUtilValue.Item("IDICS"))
            hdl.Append(" AND VPNAME = '")
            hdl.Append(Entity_Name)
            hdl.Append("'")

            Try
                p_oCmd.CommandText = hdl.ToString()
                hdl.Remove(0, hdl.Length)
                rs = p_oCmd.Execute
            Catch excp As Exception
                Call m_UtilRptRej(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", excp.Message, p_iNbOfRej)
                Call Me.FreeDbContext(rs, Nothing, Nothing, 0)
                Exit Function
            End Try

            If Not rs.EOF Then
                ' The mandate id is stored as text and later inserted with the INTEGER type.
                p_oHashUtilValue.Item("IDMANDAT") = rs.Fields("IDMANDAT").Value.ToString()
            Else
                '-----------------------------------------------------
                'Erreur mandat inexistant
                '-----------------------------------------------------
                Call m_UtilRptRej(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, "IDS_IMPMANDAT_ERR2", "", p_iNbOfRej)
                Call Me.FreeDbContext(rs, Nothing, Nothing, 0)
                Exit Function
            End If

            Call Me.FreeDbContext(rs, Nothing, Nothing, 0)

            '-----------------------------------------------------
            ' Contrôle de la référence de transaction NON VIDE (DESCRIPTION DDMVT)
            '-----------------------------------------------------
            strTmp = p_oHashUtilValue.Item("REFTRN").ToString()
            ' An empty transaction reference is rejected before any date is examined.
            If String.IsNullOrEmpty(strTmp) Then
                Call m_UtilRptRej(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, "IDS_IMPUTIL_ERR1", "", p_iNbOfRej)
                Exit Function
            End If

            '-----------------------------------------------------
            ' Contrôle de la date d'utilisation : VALIDITE )
            '-----------------------------------------------------
            strTmp = p_oHashUtilValue.Item("DATEUTIL").ToString
            ' IsValidDate decides whether DATEUTIL is acceptable. The later Substring calls take
            ' month, day and year from fixed positions.
            If Not Me.IsValidDate(strTmp) Then
                '-----------------------------------------------------
                'Erreur date invalide
                '-----------------------------------------------------
                Call m_UtilRptRej(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, "IDS_IMPUTIL_ERR2", "", p_iNbOfRej)
                Exit Function
            End If

            '-----------------------------------------------------
            ' Test sur la date de creation (dencode en entiere)
            '-----------------------------------------------------
            strTmp = p_oHashUtilValue.Item("DATECREA").ToString

            ' DATECREA must be exactly 19 characters, as in "AA/BB/CCCC hh:mm:ss": a valid date
            ' followed by an 8-character time from position 11. OrElse stops at the length test,
            ' so Substring is never reached on a short value.
            If strTmp.Length <> 19 OrElse Not Me.IsValidDate(strTmp) OrElse Not Me.IsValidTime(strTmp.Substring(11)) Then
                '-----------------------------------------------------
                'erreur date invalide
                '-----------------------------------------------------
                Call m_UtilRptRej(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, "IDS_IMPUTIL_ERR5", "", p_iNbOfRej)
                Exit Function
            End If

            '-----------------------------------------------------
            'Conversion de la zone SEQ ( valeur specifique)
            '-----------------------------------------------------

            strTmp = p_oHashUtilValue.Item("SEQ").ToString
            If String.IsNullOrEmpty(strTmp) Then
                '-----------------------------------------------------
                'Erreur séquence vide
                '-----------------------------------------------------
                Call m_UtilRptRej(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, "IDS_IMPUTIL_ERR3", "", p_iNbOfRej)
                Exit Function

            Else
                'conversion du type de séquence
                Select Case strTmp
                    ' Sequence codes are mapped FIRST→1, OOFF→0, RECUR→3, FNAL→2. The string
                    ' comparison is exact, so "first" in lower case falls to the rejection below.
                    Case "FIRST"
                        p_oHashUtilValue.Item("SEQ") = "1"
                    Case "OOFF"
                        p_oHashUtilValue.Item("SEQ") = "0"
                    Case "RECUR"
                        p_oHashUtilValue.Item("SEQ") = "3"
                    Case "FNAL"
                        p_oHashUtilValue.Item("SEQ") = "2"
                    ' Any other code is rejected with IDS_IMPUTIL_ERR4.
                    Case Else
                        'erreur séquence inconnue
                        Call m_UtilRptRej(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, "IDS_IMPUTIL_ERR4", "", p_iNbOfRej)
                        Exit Function

                End Select
            End If

            ' An existing MDTEUTIL row with the same transaction reference, use date, creation
            ' timestamp and mandate id turns this record into an update (mode 2); otherwise it is
            ' an insert (mode 1).
            hdl.Append("SELECT COUNT(*) AS CNT FROM MDTEUTIL WHERE REFTRN = N'")
            hdl.Append(p_oHashUtilValue.Item("REFTRN").ToString().Replace("'", "''"))

            strTmp = p_oHashUtilValue.Item("DATEUTIL").ToString
            hdl.Append("' AND DATEUTIL = ")
            hdl.Append("{ts '")
            ' The use date is rebuilt as an ODBC timestamp by position: "AA/BB/CCCC" becomes {ts
            ' 'CCCC-AA-BB 00:00:00'}. The first two characters are taken as the month and the
            ' middle two as the day.
            hdl.Append(strTmp.Substring(6, 4))
            hdl.Append("-")
            hdl.Append(strTmp.Substring(0, 2))
            hdl.Append("-")
            hdl.Append(strTmp.Substring(3, 2))
            hdl.Append(" 00:00:00'}")
            strTmp = p_oHashUtilValue.Item("DATECREA").ToString
            hdl.Append(" AND DATECREA = ")
            hdl.Append("{ts '")
            hdl.Append(strTmp.Substring(6, 4))
            hdl.Append("-")
            hdl.Append(strTmp.Substring(0, 2))
            hdl.Append("-")
            hdl.Append(strTmp.Substring(3, 2))
            hdl.Append(" ")
            ' The creation date uses the same date rearrangement, followed by the 8-character time
            ' taken from position 11.
            hdl.Append(strTmp.Substring(11))
            hdl.Append("'}")
            hdl.Append(" AND IDMANDAT = ")
            hdl.Append(p_oHashUtilValue.Item("IDMANDAT"))

            Try
                p_oCmd.CommandText = hdl.ToString()
                hdl.Remove(0, hdl.Length)
                rs = p_oCmd.Execute
            Catch excp As Exception
                Call m_UtilRptRej(p_oHashUtilValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", excp.Message, p_iNbOfRej)
                Call Me.FreeDbContext(rs, Nothing, Nothing, 0)
                Exit Function
            End Try

            ' COUNT(*) always returns one row, so CNT can be read without an EOF test.
            If CInt(rs.Fields("CNT").Value) > 0 Then
                p_iMode = 2
            Else
                p_iMode = 1
            End If

            ' Released here; the Finally block frees rs once more on every exit.
            Call Me.FreeDbContext(rs, Nothing, Nothing, 0)
            '-----------------------------------------------------
            'l'identifiant partenaire est egal au name de l'entité

            m_CtrlUtil = True

        Catch excp As Exception
            '-----------------------------------------------------
            'lève l'erreur, avec optionnellement l'erreur d'origine
            '-----------------------------------------------------
            If Not WriteStackTrace Then
                ' Uses the stack-trace flag as elsewhere, with code [63005].
                WriteStackTrace = True
                RaiseComException("[63005]" & excp.Message & "<!--" & excp.StackTrace & "-->")
            Else
                RaiseComException("[63005]" & excp.Message)
            End If
        Finally
            ' FreeDbContext runs on every exit, including the Exit Function paths, without a
            ' command or connection argument.
            Call Me.FreeDbContext(rs, Nothing, Nothing, 0)

            hdl = Nothing
            strTmp = Nothing
        End Try

    End Function

    '*******************************************************
    ' Purpose: Enregistrement dans le fichier de rejets des information sur les comptes TIERS rejetés
    ' Inputs: 
    '   p_oHashUtilValue : Table de hachage contenant les données
    '     p_hwdRptRejectFile : Fichier de rejets
    '     p_intI : Index courant
    '   p_strMotif : Le Motif de rejet 
    '   p_strErrDesc : la description de l'erreur
    ' Outputs: 
    '   p_iNbOfRej : nombre d'elements rejetés
    ' Exceptions:
    '*******************************************************
    Private Sub m_UtilRptRej(ByRef p_oHashUtilValue As Hashtable, ByRef p_hwdRptRejectFile As StreamWriter, _
                             ByVal p_intI As Integer, ByVal p_strMotif As String, _
                             ByVal p_strErrDesc As String, ByRef p_iNbOfRej As Integer)

        Try
            ' Each reject entry is <util><item m="<reason key>" r="<record number>"> followed by
            ' the error text, a row class, and the mandate reference, ICS, transaction reference
            ' and use date from the hash table.
            p_hwdRptRejectFile.WriteLine("<util><item m=" & Chr(34) & "{0}" & Chr(34) & " r=" & Chr(34) & "{1}" & Chr(34) & ">", p_strMotif.ToString, p_intI.ToString)
            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString)
            ' Even record numbers get clsRqLstLight and odd ones clsRqLst; for example record 4 is
            ' light and record 5 is not.
            If (p_intI Mod 2 = 0) Then
                p_hwdRptRejectFile.WriteLine("<class>" & "clsRqLstLight" & "</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>" & "clsRqLst" & "</class>")
            End If
            p_hwdRptRejectFile.WriteLine("<m_rum><![CDATA[{0}]]></m_rum>", p_oHashUtilValue.Item("REFERENCE").ToString)
            ' The ICS is written as COUNTRY, KEYCTRL, CODE, IDCREAN joined without separators,
            ' matching the ICS label order in ImplView.
            p_hwdRptRejectFile.WriteLine("<m_ics><![CDATA[{0}]]></m_ics>", p_oHashUtilValue.Item("COUNTRY").ToString + p_oHashUtilValue.Item("KEYCTRL").ToString + p_oHashUtilValue.Item("CODE").ToString + p_oHashUtilValue.Item("IDCREAN").ToString)
            p_hwdRptRejectFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", p_oHashUtilValue.Item("REFTRN").ToString)
            p_hwdRptRejectFile.WriteLine("<m_date><![CDATA[{0}]]></m_date>", p_oHashUtilValue.Item("DATEUTIL").ToString)
            p_hwdRptRejectFile.WriteLine("</item></util>")

            ' The reject is counted only after every line of the entry has been written.
            p_iNbOfRej = p_iNbOfRej + 1

        Catch excp As Exception
            '-----------------------------------------------------
            'lève l'erreur, avec optionnellement l'erreur d'origine
            '-----------------------------------------------------
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[63006]" & excp.Message & "<!--" & excp.StackTrace & "-->")
            Else
                RaiseComException("[63006]" & excp.Message)
            End If
        End Try

    End Sub

    '*******************************************************
    ' Purpose: Enregistrement dans le fichier de rejets des informations sur les comptes TIERS rejetés
    ' Inputs: 
    '   p_objXmlDoc : Doccument XML
    '     p_hwdRptRejectFile : Fichier de rejets
    '     p_intI : Index courant
    '   p_strMotif : Le Motif de rejet 
    '   p_strErrDesc : la description de l'erreur
    ' Outputs: 
    '   p_iNbOfRej : Nombre d'elements rejetés
    ' Exceptions:
    '*******************************************************
    Private Sub m_UtilRptRej(ByRef p_objXmlDoc As XmlDocument, ByRef p_hwdRptRejectFile As StreamWriter, _
                             ByVal p_intI As Integer, ByVal p_strMotif As String, _
                             ByVal p_strErrDesc As String, ByRef p_iNbOfRej As Integer)

        Try
            ' Same entry layout as the hash-table overload, with values read by XPath from the
            ' record document. A missing node makes SelectSingleNode return Nothing and InnerText
            ' throw, which ends in code [63007].
            p_hwdRptRejectFile.WriteLine("<util><item m=" & Chr(34) & "{0}" & Chr(34) & " r=" & Chr(34) & "{1}" & Chr(34) & ">", p_strMotif.ToString, p_intI.ToString)
            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString)
            If (p_intI Mod 2 = 0) Then
                p_hwdRptRejectFile.WriteLine("<class>" & "clsRqLstLight" & "</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>" & "clsRqLst" & "</class>")
            End If
            p_hwdRptRejectFile.WriteLine("<m_rum><![CDATA[{0}]]></m_rum>", p_objXmlDoc.SelectSingleNode("//use_mandate_list/use/mandate/rum").InnerText)
            p_hwdRptRejectFile.WriteLine("<m_ics><![CDATA[{0}]]></m_ics>", p_objXmlDoc.SelectSingleNode("//use_mandate_list/use/mandate/ics/country").InnerText _
                                         + p_objXmlDoc.SelectSingleNode("//use_mandate_list/use/mandate/ics/key").InnerText _
                                         + p_objXmlDoc.SelectSingleNode("//use_mandate_list/use/mandate/ics/business_code").InnerText _
                                         + p_objXmlDoc.SelectSingleNode("//use_mandate_list/use/mandate/ics/id_ics").InnerText)
            p_hwdRptRejectFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", p_objXmlDoc.SelectSingleNode("//use_mandate_list/use/transaction/reference").InnerText)
            p_hwdRptRejectFile.WriteLine("<m_date><![CDATA[{0}]]></m_date>", p_objXmlDoc.SelectSingleNode("//use_mandate_list/use/transaction/date").InnerText)
            p_hwdRptRejectFile.WriteLine("</item></util>")

            ' Counted only once the whole entry is written.
            p_iNbOfRej = p_iNbOfRej + 1

        Catch excp As Exception
            '-----------------------------------------------------
            'lève l'erreur, avec optionnellement l'erreur d'origine
            '-----------------------------------------------------
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[63007]" & excp.Message & "<!--" & excp.StackTrace & "-->")
            Else
                ' Uses the stack-trace flag as elsewhere, with codes [63006] and [63007] for the
                ' two overloads.
                RaiseComException("[63007]" & excp.Message)
            End If
        End Try

    End Sub

    '*******************************************************
    ' Purpose: Génération des informations sur les utilisations de mandat créées ou modifiées
    ' Inputs:
    '   p_hashUtilVal : Table de hachage contenant les données
    '     p_hwdRptFile : Fichier de success
    '     p_intI : Index courant
    '   p_iMode : 1 - création , 2 - mise à jour
    '   Ouputs: 
    '       Ecrit la ligne dans le fichier de success
    ' Exceptions:
    '*******************************************************
    Private Sub m_GenXmlRptUtilSuccess(ByRef p_hashUtilVal As Hashtable, _
                                       ByRef p_hwdRptFile As StreamWriter, _
                                       ByVal p_intI As Integer, _
                                       Optional ByVal p_iMode As Integer = 0)
        Try
            'permet de sortir immédiatement,
            'si la fonction m_ImpUtilInDatabase ne cree pas de frauditem
            If p_hwdRptFile Is Nothing Then Exit Sub

            'MODIFICATION : Ecriture de l'enregistrement
            p_hwdRptFile.WriteLine("<util m=" & Chr(34) & "{0}" & Chr(34) & "><item r=" & Chr(34) & "{1}" & Chr(34) & ">", p_iMode.ToString, p_intI.ToString)
            ' Uses the same even/odd class alternation as the reject report.
            If (p_intI Mod 2 = 0) Then
                p_hwdRptFile.WriteLine("<class>" & "clsRqLstLight" & "</class>")
            Else
                p_hwdRptFile.WriteLine("<class>" & "clsRqLst" & "</class>")
            End If
            p_hwdRptFile.WriteLine("<m_rum><![CDATA[{0}]]></m_rum>", p_hashUtilVal.Item("REFERENCE").ToString)
            ' The ICS is the same four-part concatenation used in reject entries.
            p_hwdRptFile.WriteLine("<m_ics><![CDATA[{0}]]></m_ics>", p_hashUtilVal.Item("COUNTRY").ToString + p_hashUtilVal.Item("KEYCTRL").ToString + p_hashUtilVal.Item("CODE").ToString + p_hashUtilVal.Item("IDCREAN").ToString)
            p_hwdRptFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", p_hashUtilVal.Item("REFTRN").ToString)
            p_hwdRptFile.WriteLine("<m_date><![CDATA[{0}]]></m_date>", p_hashUtilVal.Item("DATEUTIL").ToString)
            p_hwdRptFile.WriteLine("</item></util>")

        Catch excp As Exception
            '-----------------------------------------------------
            'lève l'erreur, avec optionnellement l'erreur d'origine
            '-----------------------------------------------------
            If Not WriteStackTrace Then
                WriteStackTrace = True
                ' Uses the stack-trace flag as elsewhere, with code [63008].
                RaiseComException("[63008]" & excp.Message & "<!--" & excp.StackTrace & "-->")
            Else
                RaiseComException("[63008]" & excp.Message)
            End If
        End Try

    End Sub

    '*******************************************************
    ' Purpose: Chargement des données dans la base de données Midas Fi
    ' Inputs: 
    '   p_oHashUtilValue:  Table de hachage contenant les données à traiter
    '     p_hwdRptRejectFile : Fichier de rejets
    '   p_intI : indice dans le fichier a traiter
    '   p_oCmd : Commande SQL
    '   p_iMode : 1 - création , 2 - mise à jour
    '   p_oHashUtilType : Table de hachage contenant le type des colonnes
    '   p_iNbOfCrea: nombre de lignes créés
    '   p_iNbOfMod : nombre de lignes modifiees
    ' Outputs: 
    '   True si ok , false sinon.
    ' Exceptions:
    '*******************************************************
    Private Function m_ImpUtilInDatabase(ByRef p_oHashUtilValue As Hashtable, _
                                         ByRef p_hwdRptRejectFile As StreamWriter, _
                                         ByVal p_intI As Integer, ByRef p_oCmd As Command, _
                                         ByVal p_iMode As Integer, ByRef p_oHashUtilType As Hashtable, _
                                         ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfMod As Integer) As Boolean

        ' m_ImpUtilInDatabase writes one record. Mode 2 updates SEQ on the row found by
        ' m_CtrlUtil; any other mode inserts a new MDTEUTIL row.
        Dim hdlSQLCol As New System.Text.StringBuilder("", 2048)
        Dim hdlSQLVal As New System.Text.StringBuilder("", 2048)
        Dim strTmp As String = ""
        Dim hdlEnum As Collections.IDictionaryEnumerator = Nothing
        Dim hdlStrSQL As New System.Text.StringBuilder("", 4096)
        Dim rs As Recordset = Nothing

        m_ImpUtilInDatabase = False

        Try
            ' Mode comes from m_CtrlUtil: 2 when a row with the same reference, dates and mandate
            ' already exists.
            If p_iMode = 2 Then
                'MODIFICATION : Traitement de la modification

                'CREATION/MISE A JOUR DES UTILISATION DE MANDAT
                '-----------------------------------------------------------------

                hdlEnum = p_oHashUtilValue.GetEnumerator()
                ' Only the SEQ key is copied into the SET list, as "SEQ=<value after
                ' FormatValue>". m_CtrlUtil has already rejected an empty SEQ, so the list is not
                ' empty here.
                Do While hdlEnum.MoveNext()

                    If String.Compare(hdlEnum.Key.ToString(), "SEQ") = 0 Then
                        strTmp = hdlEnum.Value.ToString()
                        If Not String.IsNullOrEmpty(strTmp) Then
                            Call Me.FormatValue(strTmp, p_oHashUtilType.Item(hdlEnum.Key.ToString()).ToString)

                            If hdlSQLCol.Length = 0 Then
                                hdlSQLCol.Append(hdlEnum.Key.ToString())
                                hdlSQLCol.Append("=")
                                hdlSQLCol.Append(strTmp)
                            Else
                                hdlSQLCol.Append(",")
                                hdlSQLCol.Append(hdlEnum.Key.ToString())
                                hdlSQLCol.Append("=")
                                hdlSQLCol.Append(strTmp)
                            End If
                        End If
                    End If
                Loop

                'Mise a jour de la ligne

                hdlStrSQL.Append(" UPDATE MDTEUTIL SET ")
                hdlStrSQL.Append(hdlSQLCol.ToString)

                'Filtrage de la requete (sur le VPNAME, corresponsant au code bank)
                hdlStrSQL.Append(" WHERE REFTRN = N'")
                ' The WHERE clause rebuilds the same four values that m_CtrlUtil counted, so the
                ' update hits the row that made the mode 2.
                hdlStrSQL.Append(p_oHashUtilValue.Item("REFTRN").ToString().Replace("'", "''"))

                strTmp = p_oHashUtilValue.Item("DATEUTIL").ToString
                hdlStrSQL.Append("' AND DATEUTIL = ")
                hdlStrSQL.Append("{ts '")
                ' The same positional date rebuild as in m_CtrlUtil: year from position 6, then
                ' the first two and middle two characters.
                hdlStrSQL.Append(strTmp.Substring(6, 4))
                hdlStrSQL.Append("-")
                hdlStrSQL.Append(strTmp.Substring(0, 2))
                hdlStrSQL.Append("-")
                hdlStrSQL.Append(strTmp.Substring(3, 2))
                hdlStrSQL.Append(" 00:00:00'}")

                strTmp = p_oHashUtilValue.Item("DATECREA").ToString
                hdlStrSQL.Append(" AND DATECREA = ")
                hdlStrSQL.Append("{ts '")
                hdlStrSQL.Append(strTmp.Substring(6, 4))
                hdlStrSQL.Append("-")
                hdlStrSQL.Append(strTmp.Substring(0, 2))
                hdlStrSQL.Append("-")
                hdlStrSQL.Append(strTmp.Substring(3, 2))
                hdlStrSQL.Append(" ")
                ' The time is split at positions 11, 14 and 17 and joined with colons. For a valid
                ' 19-character value this gives the same text as the single Substring(11) used in
                ' m_CtrlUtil.
                hdlStrSQL.Append(strTmp.Substring(11, 2))
                hdlStrSQL.Append(":")
                hdlStrSQL.Append(strTmp.Substring(14, 2))
                hdlStrSQL.Append(":")
                hdlStrSQL.Append(strTmp.Substring(17, 2))
                hdlStrSQL.Append("'}")
                hdlStrSQL.Append(" AND IDMANDAT = ")
                hdlStrSQL.Append(p_oHashUtilValue.Item("IDMANDAT"))

                p_oCmd.CommandText = hdlStrSQL.ToString()
                hdlStrSQL.Remove(0, hdlStrSQL.Length)
                '---OPEN THE BLOC TO TEST
                p_oCmd.Execute()

                ' The update counter grows by one per call once Execute returns, whatever number
                ' of rows the statement affected.
                p_iNbOfMod = p_iNbOfMod + 1

            Else
                'CREATION : Traitement de la création
                'CREATION/MISE A JOUR DES DE RECEPTIONS
                '-----------------------------------------------------------------

                hdlEnum = p_oHashUtilValue.GetEnumerator()

                ' Only seven keys are inserted: SEQ, IDMANDAT, REFTRN, DATEUTIL, VPNAME, VUNAME
                ' and DATECREA. ICS parts, REFERENCE and IDICS are left out. Column names and
                ' values are appended in the same loop step, so they pair up whatever order the
                ' Hashtable enumerates them in.
                Do While hdlEnum.MoveNext()

                    If String.Compare(hdlEnum.Key.ToString(), "SEQ") = 0 _
                    OrElse String.Compare(hdlEnum.Key.ToString(), "IDMANDAT") = 0 _
                             OrElse String.Compare(hdlEnum.Key.ToString(), "REFTRN") = 0 _
                             OrElse String.Compare(hdlEnum.Key.ToString(), "DATEUTIL") = 0 _
                             OrElse String.Compare(hdlEnum.Key.ToString(), "VPNAME") = 0 _
                             OrElse String.Compare(hdlEnum.Key.ToString(), "VUNAME") = 0 _
                             OrElse String.Compare(hdlEnum.Key.ToString(), "DATECREA") = 0 Then

                        strTmp = hdlEnum.Value.ToString()

                        If hdlSQLCol.Length = 0 Then
                            hdlSQLCol.Append(hdlEnum.Key.ToString())
                        Else
                            hdlSQLCol.Append(",")
                            hdlSQLCol.Append(hdlEnum.Key.ToString())
                        End If

                        ' FormatValue receives the value and its type name from the type table.
                        ' The text left in strTmp is what goes into the VALUES list.
                        Call Me.FormatValue(strTmp, p_oHashUtilType.Item(hdlEnum.Key.ToString()).ToString)

                        If hdlSQLVal.Length = 0 Then
                            hdlSQLVal.Append(strTmp)
                        Else
                            hdlSQLVal.Append(",")
                            hdlSQLVal.Append(strTmp)
                        End If

                    End If
                Loop

                ' The final statement is INSERT INTO MDTEUTIL (<columns>) VALUES (<values>), with
                ' both lists in the same order.
                hdlStrSQL.Append(" INSERT INTO MDTEUTIL (")
                hdlStrSQL.Append(hdlSQLCol.ToString())
                hdlStrSQL.Append(") VALUES (")
                hdlStrSQL.Append(hdlSQLVal)
                hdlStrSQL.Append(")")
                'Insertion de la nouvelle ligne
                p_oCmd.CommandText = hdlStrSQL.ToString()
                hdlStrSQL.Remove(0, hdlStrSQL.Length)
                '---OPEN THE BLOC TO TEST
                p_oCmd.Execute()


                ' The insert counter grows after Execute returns. If the insert throws, the Catch
                ' raises [63009] and the record is reported as rejected by ImplImport.
                p_iNbOfCrea = p_iNbOfCrea + 1
            End If

            ' Success is returned only when the statement ran without raising.
            m_ImpUtilInDatabase = True

        Catch excp As Exception

            '----------------------------------------------------
            'Nettoyage des connexions
            '----------------------------------------------------
            Call Me.FreeDbContext(rs, Nothing, Nothing, 0)

            ' Uses the stack-trace flag as elsewhere, with code [63009].
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[63009]" & excp.Message & "<!--" & excp.StackTrace & "-->")
            Else
                RaiseComException("[63009]" & excp.Message)
            End If
        Finally
            ' Clears the SQL builders and work string on every exit.
            hdlSQLCol = Nothing
            hdlSQLVal = Nothing
            hdlStrSQL = Nothing

            strTmp = Nothing

        End Try

    End Function

#End Region

End Class
