#Region "Imports"
Imports System
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Web
Imports ADODB
Imports System.Diagnostics
Imports COMMONPAY
Imports PAYMENT
Imports System.Net
#End Region

Partial Public Class ImplMDTE
    Inherits BASE


#Region "Methods"


#Region "WS-Methods"

#Region "MODIF"
    ''' <summary>
    ''' Cette fonction permet de modifier un mandat
    ''' </summary>
    ''' <param name="p_oValues"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    ''' <revision>
    ''' 21/10/2010 6.30 Bug 4768 : Suppression du champ MOTIFLOG
    ''' 23/02/2011 8.00 Bug FT 1820 : Ajout de la sauvegarde du nom de la société emettrice (!MENT) + curr_company_entity
    '''          (@COMP_ENT)
    ''' 23/02/2011 8.00 Bug FT 1815 : Sauvegarde du nom de l'utilisateur ayant cree le mandat (!VUNAME_CREA)
    ''' 10/07/2012 10.0.1 :  Ajout de code pour generatio du PDF
    '''  04/10/2012 10.1:
    '''          Ajout des multipayeur en fonction de la variable de la table parameter que l'on recuperera en début de méthode (IMPLID : 80138)
    ''' 08/06/2011 4.30 Bug FT 470 : Ajout de la personnalisation de MOTIF
    ''' 28/09/2011 5.10 Bug FT 703 : Prise en compte du telechargement PDF depuis URL et pas que depuis SP
    ''' 11/10/2011 5.10 Bug FT 703 : modif rq
    ''' </revision>
    Public Function ImplModif(ByRef p_oValues As REQUESTDATA) As Boolean

        ' One StringBuilder serves every statement in this method. After each text is copied to
        ' the command it is cleared with Remove(0, Length), so the next UPDATE starts from an
        ' empty buffer.
        Dim sSql As New StringBuilder("", 1024)

        Dim sDate() As String
        ' The connection and the command are shared by every statement below, so the field update,
        ' the status change, the beneficiary update and the PDF upload all run inside the same
        ' transaction.
        Dim oCnxDB As New ADODB.Connection
        Dim oCmdDB As New ADODB.Command
        ' iTransLevel receives the level returned by BeginTrans and is handed to FreeDbContext in
        ' the Catch block. It is still 0 if the failure happens before the transaction is opened.
        Dim iTransLevel As Integer = 0
        Dim sFileName As String = ""
        Dim sFileNameLogo As String = ""

        ' The MODIFINI branch below sets exactly one of bInit, bModifIni and bModifFin. These
        ' flags decide which columns the first UPDATE writes and which ID_LAST_ACTION the status
        ' UPDATE records.
        Dim bInit As Boolean = False
        Dim bModifIni As Boolean = False
        Dim bModifFin As Boolean = False

        ' Set only when CALRUM equals "OK" in initial or first-modification mode. It switches
        ' REFERENCE from the caller's REF value to the value computed by m_CalCulRum.
        Dim bCalculRum As Boolean = False
        ' Captured once, before the transaction, and passed to m_CalCulRum, so the reference
        ' calculation uses this single timestamp.
        Dim drModifMndat As DateTime = Nothing
        Dim sStatus As String = ""

        ' Declared at method scope so that the Finally block can still close the reader if an
        ' exception is raised between opening the temp file and closing it.
        Dim oReader As BinaryReader = Nothing

        Dim iLenBinary As Integer ' Longueur pour PDF

        Dim drRecord As ADODB.Recordset = Nothing

        ' The result is inverted: it stays True on any early exit and becomes False only after the
        ' commit has succeeded.
        ImplModif = True

        Try
            ' The command is prepared, the connection uses a client-side cursor and is opened on
            ' Dsn_Fi, and the command is bound to that connection before the access check runs
            ' through it.
            InitCommand(oCmdDB, True)
            oCnxDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oCnxDB.Open(Dsn_Fi)
            InitConnection(oCnxDB)
            oCmdDB.ActiveConnection = oCnxDB

            ' Contrôle des droits d'accès
            If IsMdtAccess(Entity_Name, oCmdDB, "MASTERMDTE") = False Then
                ' The access check on MASTERMDTE happens before BeginTrans, so a refused user is
                ' stopped before any transaction exists.
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If ' Fin du controle droits


            ' Date de modification du mandat
            drModifMndat = DateTime.Now

            ' From here on, every write up to CommitTrans belongs to one transaction. Any
            ' exception lands in the Catch block, which passes this level to FreeDbContext.
            iTransLevel = oCnxDB.BeginTrans()


            'PRIVIVAN-982
            'Indiquer quel est le type de mandat migré ou créant
            sSql.Append("UPDATE MDTMASTER SET ")
            ' MODIFINI selects the mode. A missing key or any unrecognised value writes action 1
            ' and sets bInit. "0" writes action 15 and sets bModifIni. "1" writes action 16 and
            ' sets bModifFin.
            If p_oValues.Item("MODIFINI") Is Nothing Then
                sSql.Append("ID_LAST_ACTION = 1")
                bInit = True
            Else
                If String.Compare(p_oValues.Item("MODIFINI").ToString, "0") = 0 Then
                    sSql.Append("ID_LAST_ACTION = 15")
                    bModifIni = True
                ElseIf String.Compare(p_oValues.Item("MODIFINI").ToString, "1") = 0 Then
                    sSql.Append("ID_LAST_ACTION = 16")
                    bModifFin = True
                Else 'cas pour ko
                    sSql.Append("ID_LAST_ACTION = 1")
                    bInit = True
                End If
            End If
            ' REFERENCE, PAYE and IDICS are written in initial and first-modification modes only.
            ' In bModifFin mode this first UPDATE touches only the audit and MOTIF columns.
            If bInit OrElse bModifIni Then
                'reference eligible au calcul automatique
                If p_oValues.Item("CALRUM") IsNot Nothing Then
                    If String.Compare(p_oValues.Item("CALRUM").ToString, "OK") = 0 Then
                        bCalculRum = True
                    End If
                End If
                If bCalculRum Then 'SAS
                    'Ref = Millesime+Id mandat base arrondi largueur ref + nom du VeP
                    sSql.Append(",REFERENCE = N'")
                    ' The computed reference has its single quotes doubled first. Then the
                    ' placeholder $000SEQ000$ is replaced by the raw MDTID text. For example, a
                    ' template "R$000SEQ000$" with MDTID 42 becomes R42.
                    sSql.Append(m_CalCulRum(p_oValues, drModifMndat, oCmdDB).Replace("'", "''").Replace("$000SEQ000$", p_oValues.Item("MDTID").ToString()))
                    sSql.Append("'")
                Else
                    'REFERENCE
                    If p_oValues.Item("REF") Is Nothing Then
                        ' A missing REF stores a single space rather than NULL. PAYE and
                        ' REFBEFMIGR follow the same rule.
                        sSql.Append(",REFERENCE = ' '")
                    Else
                        sSql.Append(",REFERENCE = N'")
                        sSql.Append(p_oValues.Item("REF").ToString.Replace("'", "''")) ' v3.0
                        sSql.Append("'")
                    End If
                End If

            End If
            ' The reference before migration is written only in initial mode, so later
            ' modifications leave it unchanged.
            If bInit Then
                'REFERENCE AVANT MIGRATION
                If p_oValues.Item("REFOLD") Is Nothing Then
                    sSql.Append(",REFBEFMIGR = ' '")
                Else
                    sSql.Append(",REFBEFMIGR = N'")
                    sSql.Append(p_oValues.Item("REFOLD").ToString.Replace("'", "''")) ' v3.0
                    sSql.Append("'")
                End If
            End If

            ' CREANCIER 

            If bInit OrElse bModifIni Then
                If p_oValues.Item("CREAN") Is Nothing Then
                    sSql.Append(",PAYE = ' '")
                Else
                    sSql.Append(",PAYE = N'")
                    sSql.Append(p_oValues.Item("CREAN").ToString.Replace("'", "''")) ' v3.0
                    sSql.Append("'")
                End If
            End If

            'NUM ICS
            If bInit OrElse bModifIni Then
                If p_oValues.Item("ICS") Is Nothing Then
                    sSql.Append(",IDICS=NULL")
                Else
                    sSql.Append(",IDICS=")
                    ' The CLng and ToString round trip puts only a normalised integer into the
                    ' SQL. A non-numeric ICS raises an exception, which is handled by the Catch
                    ' block.
                    sSql.Append(CLng(p_oValues.Item("ICS").ToString).ToString)
                End If
            End If

            ' The rest of this block runs only in initial mode. Here the schema, payer contact,
            ' signature, migration, contract, document URL and complementary info columns are
            ' rewritten.
            If bInit Then
                ' SCHEMA
                If p_oValues.Item("SCHEMA") Is Nothing Then
                    sSql.Append(",SCHEMASDD=NULL")
                Else
                    sSql.Append(",SCHEMASDD=")
                    sSql.Append(CLng(p_oValues.Item("SCHEMA").ToString).ToString)
                End If



                'PAYEUR
                If p_oValues.Item("PAYEUR") Is Nothing Then
                    sSql.Append(",PAYEUR=' '")
                Else
                    sSql.Append(",PAYEUR=N'")
                    sSql.Append(p_oValues.Item("PAYEUR").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If

                'PAYEUR_EMAIL
                If p_oValues.Item("PAYEUR_EMAIL") Is Nothing Then
                    sSql.Append(",PAYEUR_EMAIL=null")
                Else
                    sSql.Append(",PAYEUR_EMAIL=N'")
                    sSql.Append(p_oValues.Item("PAYEUR_EMAIL").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If

                'PAYEUR_TELEPHONE
                If p_oValues.Item("PAYEUR_TELEPHONE") Is Nothing Then
                    sSql.Append(",PAYEUR_TELEPHONE=null")
                Else
                    sSql.Append(",PAYEUR_TELEPHONE=N'")
                    sSql.Append(p_oValues.Item("PAYEUR_TELEPHONE").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If


                'PRIVIVAN-352 
                'GESTION DE LA DATE DE SIGNATURE
                If p_oValues.Item("DATESIGN") IsNot Nothing AndAlso Not String.IsNullOrEmpty(p_oValues.Item("DATESIGN").ToString) Then
                    ' DATESIGN is split on "/" and rebuilt as an ODBC timestamp literal {ts
                    ' 'yyyy-..-.. 00:00:00'}. The third field is taken as the year, and one-digit
                    ' parts are left-padded with a zero. The value must contain at least three
                    ' "/"-separated parts.
                    sSql.Append(",DATE_SIGN={ts '")
                    sDate = p_oValues.Item("DATESIGN").ToString.Replace("'", "''").Split("/"c)
                    sSql.Append(sDate(2))
                    sSql.Append("-")
                    ' The first two fields are ordered by the thread locale. Under LCID 1033,
                    ' "3/7/yyyy" becomes yyyy-03-07. Under any other locale, the same input
                    ' becomes yyyy-07-03.
                    If GetThreadLocale() = 1033 Then
                        If sDate(0).Length = 1 Then
                            sSql.Append("0") 'on rajoute un zero a gauche jusqu'a avoir des JJ
                        End If
                        sSql.Append(sDate(0))
                        sSql.Append("-")
                        If sDate(1).Length = 1 Then
                            sSql.Append("0") 'on rajoute un zero a gauche jusqu'a avoir des MM
                        End If
                        sSql.Append(sDate(1))
                    Else
                        If sDate(1).Length = 1 Then
                            sSql.Append("0") 'on rajoute un zero a gauche jusqu'a avoir des MM
                        End If
                        sSql.Append(sDate(1))
                        sSql.Append("-")
                        If sDate(0).Length = 1 Then
                            sSql.Append("0") 'on rajoute un zero a gauche jusqu'a avoir des JJ
                        End If
                        sSql.Append(sDate(0))
                    End If
                    ' The time part is always midnight, so only the calendar day is stored.
                    sSql.Append(" 00:00:00'}")
                Else
                    sSql.Append(",DATE_SIGN=NULL")
                End If
                'DATESIGNWHERE
                If p_oValues.Item("DATESIGNWHERE") Is Nothing Then
                    sSql.Append(",DATE_SIGN_WHERE=NULL")
                Else
                    sSql.Append(",DATE_SIGN_WHERE=N'")
                    sSql.Append(p_oValues.Item("DATESIGNWHERE").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If
                'PRIVIVAN-352
                'GESTION DE LA DATE DE MIGRATION DU MANDAT
                'DATEMIGROPT
                If p_oValues.Item("DATEMIGROPT") Is Nothing Then
                    ' DATE_MIGR_FLAG stores DATEMIGROPT as an integer. The same value then decides
                    ' below whether DATE_MIGR is written at all.
                    sSql.Append(",DATE_MIGR_FLAG=NULL")
                Else
                    sSql.Append(",DATE_MIGR_FLAG=")
                    sSql.Append(CLng(p_oValues.Item("DATEMIGROPT").ToString).ToString)
                End If

                'DATEMIGR 
                If p_oValues.Item("DATEMIGR") Is Nothing OrElse p_oValues.Item("DATEMIGROPT") Is Nothing Then
                    ' DATE_MIGR is NULL when either DATEMIGR or DATEMIGROPT is missing, or when
                    ' DATEMIGROPT is "0". Otherwise it is rebuilt with the same locale-dependent
                    ' day and month order as DATE_SIGN.
                    sSql.Append(",DATE_MIGR=NULL")
                ElseIf String.Compare(p_oValues.Item("DATEMIGROPT").ToString, "0") = 0 Then
                    sSql.Append(",DATE_MIGR=NULL")
                Else
                    sSql.Append(",DATE_MIGR={ts '")
                    sDate = p_oValues.Item("DATEMIGR").ToString.Replace("'", "''").Split("/"c)
                    sSql.Append(sDate(2))
                    sSql.Append("-")
                    If GetThreadLocale() = 1033 Then
                        If sDate(0).Length = 1 Then
                            sSql.Append("0") 'on rajoute un zero a gauche jusqu'a avoir des JJ
                        End If
                        sSql.Append(sDate(0))
                        sSql.Append("-")
                        If sDate(1).Length = 1 Then
                            sSql.Append("0") 'on rajoute un zero a gauche jusqu'a avoir des MM
                        End If
                        sSql.Append(sDate(1))
                    Else
                        If sDate(1).Length = 1 Then
                            sSql.Append("0") 'on rajoute un zero a gauche jusqu'a avoir des MM
                        End If
                        sSql.Append(sDate(1))
                        sSql.Append("-")
                        If sDate(0).Length = 1 Then
                            sSql.Append("0") 'on rajoute un zero a gauche jusqu'a avoir des JJ
                        End If
                        sSql.Append(sDate(0))
                    End If
                    sSql.Append(" 00:00:00'}")
                End If

                'VERIF POUR SAVOIR QUI A CREE LE MANDAT
                If p_oValues.Item("CNTNUMID") Is Nothing Then
                    ' From here to INFO_CPLT_OTHER, each contract field follows the same pattern:
                    ' a missing key writes SQL NULL, and a present key writes an N'' Unicode
                    ' literal with its single quotes doubled.
                    sSql.Append(",CNT_NUM_ID=NULL")
                Else
                    sSql.Append(",CNT_NUM_ID=N'")
                    sSql.Append(p_oValues.Item("CNTNUMID").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If

                ' DESCRIPTION
                If p_oValues.Item("CNTDESC") Is Nothing Then
                    sSql.Append(",CNT_DESC=NULL")
                Else
                    sSql.Append(",CNT_DESC=N'")
                    sSql.Append(p_oValues.Item("CNTDESC").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If


                'DEBT ID
                If p_oValues.Item("CNTIDDEB") Is Nothing Then
                    sSql.Append(",CNT_ID_DEB=NULL")
                Else
                    sSql.Append(",CNT_ID_DEB=N'")
                    sSql.Append(p_oValues.Item("CNTIDDEB").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If

                'DEBT PAY FOR NAME
                If p_oValues.Item("CNTDEBPAYFORNAME") Is Nothing Then
                    sSql.Append(",CNT_DEB_PAY_FOR_NAME=NULL")
                Else
                    sSql.Append(",CNT_DEB_PAY_FOR_NAME=N'")
                    sSql.Append(p_oValues.Item("CNTDEBPAYFORNAME").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If

                'DEBT PAY FOR ID
                If p_oValues.Item("CNTDEBPAYFORID") Is Nothing Then
                    sSql.Append(",CNT_DEB_PAY_FOR_ID=NULL")
                Else
                    sSql.Append(",CNT_DEB_PAY_FOR_ID=N'")
                    sSql.Append(p_oValues.Item("CNTDEBPAYFORID").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If

                'CREAN PAY FOR NAME
                If p_oValues.Item("CNTCREANPAYFORNAME") Is Nothing Then
                    sSql.Append(",CNT_CREAN_PAY_FOR_NAME=NULL")
                Else
                    sSql.Append(",CNT_CREAN_PAY_FOR_NAME=N'")
                    sSql.Append(p_oValues.Item("CNTCREANPAYFORNAME").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If

                'CREAN PAY FOR ID
                If p_oValues.Item("CNTCREANPAYFORID") Is Nothing Then
                    sSql.Append(",CNT_CREAN_PAY_FOR_ID=NULL")
                Else
                    sSql.Append(",CNT_CREAN_PAY_FOR_ID=N'")
                    sSql.Append(p_oValues.Item("CNTCREANPAYFORID").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If

                'URL DU PDF
                If p_oValues.Item("INFOURLDOC") Is Nothing Then
                    ' URLGEN keeps the document URL. The same INFOURLDOC key later decides whether
                    ' the PDF is downloaded or generated locally.
                    sSql.Append(",URLGEN=NULL")
                Else
                    sSql.Append(",URLGEN=N'")
                    sSql.Append(p_oValues.Item("INFOURLDOC").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If

                'RECUP4  
                If p_oValues.Item("INFOCPLTBACK") Is Nothing Then
                    sSql.Append(",INFO_CPLT_BACK=NULL")
                Else
                    sSql.Append(",INFO_CPLT_BACK=N'")
                    sSql.Append(p_oValues.Item("INFOCPLTBACK").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If

                'RECUP5  
                If p_oValues.Item("INFOCPLTOTHER") Is Nothing Then
                    sSql.Append(",INFO_CPLT_OTHER=NULL")
                Else
                    sSql.Append(",INFO_CPLT_OTHER=N'")
                    sSql.Append(p_oValues.Item("INFOCPLTOTHER").ToString.Replace("'", "''"))
                    sSql.Append("'")
                End If

                'PRIVIVAN-237
                If p_oValues.Item("INFOCPLTLANG") Is Nothing Then
                    sSql.Append(",INFO_CPLT_LANG=NULL")
                Else
                    sSql.Append(",INFO_CPLT_LANG=")
                    ' INFO_CPLT_LANG is stored as an integer, so a non-numeric language value
                    ' raises an exception and ends in the Catch block.
                    sSql.Append(CLng(p_oValues.Item("INFOCPLTLANG").ToString).ToString)
                End If

            End If

            'identifiant userweb
            sSql.Append(",VUNAME_LAST_ACTION = '")
            ' The last-action user columns are written in every mode, including bModifFin, so each
            ' successful call records who made it.
            sSql.Append(User_Name)
            sSql.Append("'")
            'ettketet de l'utilisateur
            sSql.Append(",FULLVUNAME_LAST_ACTION = N'")
            sSql.Append(FullUser_Name.Replace("'", "''"))
            sSql.Append("'")
            'motif de modif
            If p_oValues.Item("MOTIF") Is Nothing Then
                ' Unlike the CAUSE handling in ImplChgStatus, a missing MOTIF stores NULL rather
                ' than an empty string.
                sSql.Append(",MOTIF_LAST_MODIF = NULL")
            Else
                sSql.Append(",MOTIF_LAST_MODIF = N'")
                sSql.Append(p_oValues.Item("MOTIF").ToString.Replace("'", "''"))
                sSql.Append("'")
            End If
            'conditions de modif de status
            sSql.Append(" WHERE STATUS in (0,3) ")
            'id mandat
            sSql.Append(" AND IDMANDAT =")
            ' The WHERE clause restricts the update to a mandate of this entity whose status is 0
            ' or 3. If nothing matches, zero rows change and the method still continues to the
            ' status step.
            sSql.Append(CLng(p_oValues.Item("MDTID").ToString).ToString)
            'entite
            sSql.Append(" AND VPNAME = '")
            sSql.Append(Entity_Name)
            sSql.Append("'")

            oCmdDB.CommandText = sSql.ToString()

            sSql.Remove(0, sSql.Length)

            ' adExecuteNoRecords tells ADO that the statement returns no rows, so no recordset is
            ' built.
            oCmdDB.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)


            'CHANGEMENT D'ETAT (STATUS)

            'cas from KO
            If p_oValues.Item("INCOMP") Is Nothing Then
                ' When INCOMP is missing, the new status comes from the "MOD" cycle. The initial
                ' and new payer and contract values are passed so that m_GetStatusFromCycle can
                ' compare them. ICS, SCHEMA, DATEMIGROPT and TYPERECUR are read without a Nothing
                ' check, so the request must carry them.
                sStatus = m_GetStatusFromCycle(oCmdDB, p_oValues.Item("ICS").ToString(), "MOD", CInt(p_oValues.Item("SCHEMA").ToString), CInt(p_oValues.Item("DATEMIGROPT").ToString), 0, CInt(p_oValues.Item("TYPERECUR").ToString), If(p_oValues.Item("PAYEUR_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_INIT").ToString), If(p_oValues.Item("PAYEUR_LABEL_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_LABEL_INIT").ToString), If(p_oValues.Item("PAYEUR_BIC_CODE_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_BIC_CODE_INIT").ToString), If(p_oValues.Item("PAYEUR_CPT_CODE_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE_INIT").ToString), If(p_oValues.Item("CNTNUMID_INIT") Is Nothing, "", p_oValues.Item("CNTNUMID_INIT").ToString), If(p_oValues.Item("PAYEUR") Is Nothing, "", p_oValues.Item("PAYEUR").ToString), If(p_oValues.Item("PAYEUR_NAME") Is Nothing, "", p_oValues.Item("PAYEUR_NAME").ToString), If(p_oValues.Item("PAYEUR_BIC_CODE") Is Nothing, "", p_oValues.Item("PAYEUR_BIC_CODE").ToString), If(p_oValues.Item("PAYEUR_CPT_CODE") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE").ToString), If(p_oValues.Item("CNTNUMID") Is Nothing, "", p_oValues.Item("CNTNUMID").ToString))
            ElseIf String.Compare(p_oValues.Item("INCOMP").ToString, "OK") = 0 Then
                'cas from mandat complete
                sStatus = "3"
            Else
                ' Any INCOMP value other than "OK" goes through the same cycle call. Only "OK",
                ' marking a completed mandate, forces status 3 directly.
                sStatus = m_GetStatusFromCycle(oCmdDB, p_oValues.Item("ICS").ToString(), "MOD", CInt(p_oValues.Item("SCHEMA").ToString), CInt(p_oValues.Item("DATEMIGROPT").ToString), 0, CInt(p_oValues.Item("TYPERECUR").ToString), If(p_oValues.Item("PAYEUR_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_INIT").ToString), If(p_oValues.Item("PAYEUR_LABEL_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_LABEL_INIT").ToString), If(p_oValues.Item("PAYEUR_BIC_CODE_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_BIC_CODE_INIT").ToString), If(p_oValues.Item("PAYEUR_CPT_CODE_INIT") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE_INIT").ToString), If(p_oValues.Item("CNTNUMID_INIT") Is Nothing, "", p_oValues.Item("CNTNUMID_INIT").ToString), If(p_oValues.Item("PAYEUR") Is Nothing, "", p_oValues.Item("PAYEUR").ToString), If(p_oValues.Item("PAYEUR_NAME") Is Nothing, "", p_oValues.Item("PAYEUR_NAME").ToString), If(p_oValues.Item("PAYEUR_BIC_CODE") Is Nothing, "", p_oValues.Item("PAYEUR_BIC_CODE").ToString), If(p_oValues.Item("PAYEUR_CPT_CODE") Is Nothing, "", p_oValues.Item("PAYEUR_CPT_CODE").ToString), If(p_oValues.Item("CNTNUMID") Is Nothing, "", p_oValues.Item("CNTNUMID").ToString))
            End If


            ' The status is written in a separate UPDATE because its value is known only after the
            ' field update has run.
            sSql.Append("UPDATE MDTMASTER SET ")
            sSql.Append("STATUS=")
            sSql.Append(sStatus)
            'verif si annul ou suspendre ou maj
            If bModifIni Then
                ' The recorded action depends on the mode: 11 after a first modification, 12 after
                ' a final one, and 1 in initial mode.
                sSql.Append(",ID_LAST_ACTION = 11")
            ElseIf bModifFin Then
                sSql.Append(",ID_LAST_ACTION = 12")
            Else
                sSql.Append(",ID_LAST_ACTION = 1")
            End If
            ' WHERE STATUS <> sStatus makes this a no-op when the status is unchanged, so
            ' ID_LAST_ACTION written by the first UPDATE is kept in that case.
            sSql.Append(" WHERE STATUS <> ")
            sSql.Append(sStatus)
            sSql.Append(" AND IDMANDAT = ")
            sSql.Append(CLng(p_oValues.Item("MDTID").ToString).ToString)
            sSql.Append(" AND VPNAME = '")
            sSql.Append(Entity_Name)
            sSql.Append("'")

            oCmdDB.CommandText = sSql.ToString()
            sSql.Remove(0, sSql.Length)
            oCmdDB.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'Recherche la présence d'une releve d'identte jointe au mandat
            m_UpdateBenef(bInit, bModifFin, oCmdDB, p_oValues, p_oValues.Item("MDTID").ToString)

            ' GENERATION DU PDF
            If p_oValues.Item("INFOURLDOC") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("INFOURLDOC").ToString) Then

                '1)'RECUPERATION PDF
                ' generation PDF
                m_CreatePdf(sFileName, sFileNameLogo, p_oValues.Item("MDTID").ToString, oCmdDB)

            Else
                ' A non-empty INFOURLDOC means the PDF is downloaded. Any failure in the inner Try
                ' sets SELURLBASE to ERRORURL1 and falls back to a local m_CreatePdf, so the
                ' transaction is not abandoned because of the URL.
                Dim cltDoc As New System.Net.WebClient()
                Try
                    ' Only URLs accepted by m_IsHttpUrl are fetched. Anything else throws into the
                    ' inner Catch and takes the fallback path.
                    If Not m_IsHttpUrl(p_oValues.Item("INFOURLDOC").ToString) Then Throw New ArgumentException("INFOURLDOC")
                    ' The temp file is named from the mandate id with a pdf extension and placed
                    ' in the system temp folder, so its path is known for the upload and the
                    ' delete below.
                    sFileName = Get_TempFileName(System.IO.Path.GetTempPath(), "mdte" & p_oValues.Item("MDTID").ToString, "pdf")
                    cltDoc.DownloadFile(p_oValues.Item("INFOURLDOC").ToString, sFileName)

                    Dim oFileInfo As System.IO.FileInfo = New System.IO.FileInfo(sFileName)

                    ' A zero-byte download counts as a failure, with the same handling as an
                    ' exception: the empty file is deleted and the PDF is generated instead.
                    If oFileInfo.Length = 0 Then
                        p_oValues.Item("SELURLBASE") = "ERRORURL1"
                        If File.Exists(sFileName) Then
                            File.Delete(sFileName)
                        End If
                        ' generation PDF
                        m_CreatePdf(sFileName, sFileNameLogo, p_oValues.Item("MDTID").ToString, oCmdDB)
                    End If


                    cltDoc = Nothing


                Catch ex As Exception
                    ' sFileName may already point to a partial download, so it is removed before
                    ' m_CreatePdf is called.
                    cltDoc = Nothing
                    'on recupere pas le pdf, on met le code retour à KO_1 et on incremente
                    p_oValues.Item("SELURLBASE") = "ERRORURL1"
                    If File.Exists(sFileName) Then
                        File.Delete(sFileName)
                    End If
                    ' generation PDF
                    m_CreatePdf(sFileName, sFileNameLogo, p_oValues.Item("MDTID").ToString, oCmdDB)
                End Try


            End If

            ' Whichever path produced it, a non-empty sFileName is read into the PDF column and
            ' then deleted.
            If Not String.IsNullOrEmpty(sFileName) Then

                oReader = New BinaryReader(File.Open(sFileName, FileMode.Open))
                ' The length is converted with CInt, so a file larger than Integer.MaxValue bytes
                ' raises an overflow, which is caught below.
                iLenBinary = CInt(oReader.BaseStream.Length)
                If iLenBinary > 0 Then
                    ' The PDF is stored and action 17 is recorded only for a mandate of this
                    ' entity whose VUNAME_CREA equals the current user. For any other creator, no
                    ' row changes.
                    sSql.Append("UPDATE MDTMASTER SET PDF = ? , ID_LAST_ACTION = 17 WHERE IDMANDAT = ")
                    sSql.Append(CLng(p_oValues.Item("MDTID").ToString).ToString)
                    sSql.Append(" AND VUNAME_CREA = '")
                    sSql.Append(User_Name)
                    sSql.Append("'")
                    sSql.Append(" AND VPNAME = '")
                    sSql.Append(Entity_Name)
                    sSql.Append("'")

                    oCmdDB.CommandText = sSql.ToString()
                    ' The file bytes go into the "?" placeholder as an adBinary input parameter
                    ' sized to the file length, instead of being written into the SQL text.
                    oCmdDB.Parameters.Append(oCmdDB.CreateParameter("PDF", ADODB.DataTypeEnum.adBinary, ADODB.ParameterDirectionEnum.adParamInput, iLenBinary, oReader.ReadBytes(iLenBinary)))

                    oCmdDB.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    sSql.Remove(0, sSql.Length)
                    ' The named parameter is removed after execution so that the command carries
                    ' no leftover PDF parameter.
                    oCmdDB.Parameters.Delete("PDF")

                End If
                ' The reader is closed before File.Delete, because the open stream holds the file
                ' and deleting it would otherwise fail.
                oReader.Close()
                oReader = Nothing
                File.Delete(sFileName)
            End If

            ' The logo temp file is only deleted here, never uploaded.
            If Not String.IsNullOrEmpty(sFileNameLogo) Then
                File.Delete(sFileNameLogo)
            End If


            ' The commit makes the field update, status change, beneficiary update and PDF upload
            ' permanent together.
            oCnxDB.CommitTrans()
            oCmdDB = Nothing
            oCnxDB.Close()
            oCnxDB = Nothing

            ' Reaching this line is the only way the result becomes False, which signals success.
            ImplModif = False

        Catch ex As Exception
            ' FreeDbContext receives the transaction level together with the command and
            ' connection, so the open database context is released from here on failure.
            FreeDbContext(drRecord, oCmdDB, oCnxDB, iTransLevel)
            ' While WriteStackTrace is False, the error text also carries the stack trace inside
            ' an HTML comment, and the flag is then set. After that, only "[61007]" plus the
            ' message is passed on.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61007]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61007]" & ex.Message)
            End If

            ' The function returns with its result still True.
            Exit Function

        Finally
            sSql = Nothing
            drModifMndat = Nothing
            sFileName = Nothing
            sFileNameLogo = Nothing
            ' This closes the temp-file reader when an exception left it open.
            If oReader IsNot Nothing Then oReader.Close()
            oReader = Nothing
            sStatus = Nothing
        End Try
    End Function
#End Region

#Region "CHGSTATUS"



    ''' <summary>
    '''  Cette fonction permet de changer le statut d'un mandat suivant les actions
    ''' </summary>
    ''' <param name="p_oValues"></param>
    ''' <returns></returns>
    ''' <history>
    ''' </history>
    ''' <revision>
    ''' 28/06/2010 Refacto "Code mort"
    '''     Suppression de variables non utilisés
    ''' 20/07/2010 Bug 8049 : Correction d'une erreur de requete
    ''' 17/11/2010 v 6.20
    '''     IMPLKID N° 3739 - prise en compte du reforcement du UPPER sur les comparaison d'un champ alphanumerique insensible aux accents et à la casse
    ''' 15/08/2011 v5.00 pad Bug 630 : Optimisation pour eviter le count (*)
    ''' </revision>
    Public Function ImplChgStatus(ByRef p_oValues As REQUESTDATA, ByVal p_iStatus As Integer, Optional ByRef p_lngRecAffected As Long = 0) As Boolean

        ' This method changes a mandate's status in bulk. The same builder is reused for each
        ' batch statement and cleared after every execution.
        Dim sSql As New StringBuilder("", 1024)
        ' VARIABLES POUR LE TRAITEMENT PAR LOT :
        Dim sNB_REF As String = ""
        Dim sNB_REF_RMV As String = ""
        Dim sNB_REF_ALL As String = ""
        Dim sNB_REF_RQ As String = ""
        ' sLstCod holds the comma-separated mandate ids. In ALL mode it is the exclusion list. In
        ' the other mode it is the current batch being built.
        Dim sLstCod As New StringBuilder("", 2048)
        Dim TabValRet() As String = Nothing

        Dim oCnxDB As New ADODB.Connection
        Dim oCmdDB As New ADODB.Command
        Dim II, iPosEqual As Integer
        Dim iTransLevel As Integer = 0
        Dim sTargetStatus As String = ""
        Dim sSrcStatus As String = ""
        Dim sActionRubrique As String = ""
        ' vAffectedValue receives the RecordsAffected count from each Execute call and is added to
        ' p_lngRecAffected.
        Dim vAffectedValue As Object = Nothing

        ' The result is inverted here as well: it stays True unless the commit succeeds.
        ImplChgStatus = True

        Try
            ' The caller's counter is reset before any work, so a failed call reports only what
            ' was counted before the error.
            p_lngRecAffected = 0

            ' A missing CAUSE leaves the reason as an empty string, so MOTIF_LAST_MODIF is set to
            ' N'' rather than NULL.
            If p_oValues.Item("CAUSE") IsNot Nothing Then
                sActionRubrique = p_oValues.Item("CAUSE").ToString
            End If


            'DEFINITION DES VARIABLES SUIVANT LE STATUS
            If p_iStatus = 0 Then
                ' Requested status to action code and allowed source statuses: 0 is action 5 from
                ' 1; 1 is 4 from 0,8; 2 is 3 from 0; 4 is 6 from 0; 5 is 7 from 2,4; 7 is 9 from
                ' 6,9,10,11; 8 is 10 from 7,9,10,11. Rows outside the source list are left
                ' unchanged.
                sTargetStatus = "5"
                sSrcStatus = "1"
            ElseIf p_iStatus = 1 Then
                sTargetStatus = "4"
                sSrcStatus = "0,8"
            ElseIf p_iStatus = 2 Then
                sTargetStatus = "3"
                sSrcStatus = "0"
            ElseIf p_iStatus = 4 Then
                sTargetStatus = "6"
                sSrcStatus = "0"
            ElseIf p_iStatus = 5 Then
                sTargetStatus = "7"
                sSrcStatus = "2,4"
            ElseIf p_iStatus = 7 Then
                sTargetStatus = "9"
                sSrcStatus = "6,9,10,11"
            ElseIf p_iStatus = 8 Then
                sTargetStatus = "10"
                sSrcStatus = "7,9,10,11"
            Else
                ' Any other requested status, such as 3 or 6, is rejected here, before the
                ' connection is opened.
                RaiseComException(ERROR1)
            End If

            InitCommand(oCmdDB, True)
            oCnxDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oCnxDB.Open(Dsn_Fi)
            InitConnection(oCnxDB)
            oCmdDB.ActiveConnection = oCnxDB


            ' Contrôle des droits d'accès
            If IsMdtAccess(Entity_Name, oCmdDB, "MASTERMDTE") = False Then
                ' The access check on MASTERMDTE comes before the selection is processed and
                ' before BeginTrans.
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            'formattage de la list de valeurs a traiter pour la rendre exploitable 


            If p_oValues.Item("NB_REF") IsNot Nothing Then
                ' NB_REF, NB_REF_RMV and NB_REF_ALL are read as plain text. Any missing key leaves
                ' its variable as an empty string.
                sNB_REF = p_oValues.Item("NB_REF").ToString
            End If
            If p_oValues.Item("NB_REF_RMV") IsNot Nothing Then
                sNB_REF_RMV = p_oValues.Item("NB_REF_RMV").ToString
            End If
            If p_oValues.Item("NB_REF_ALL") IsNot Nothing Then
                sNB_REF_ALL = p_oValues.Item("NB_REF_ALL").ToString
            End If

            If p_oValues.Item("NB_REF_RQ") IsNot Nothing Then
                ' NB_REF_RQ arrives Base64-encoded and is decoded to the text that is placed
                ' inside the IN (...) clause in ALL mode.
                sNB_REF_RQ = Base64ToTxtEnc(p_oValues.Item("NB_REF_RQ").ToString)
            End If

            ' goAsyncMode receives the four selection inputs together with sLstCod and TabValRet
            ' against MDTMASTER.IDMANDAT. The two branches below read sLstCod and TabValRet after
            ' this call.
            goAsyncMode(sNB_REF_ALL, sNB_REF_RQ, sNB_REF_RMV, sNB_REF, sLstCod, TabValRet, oCmdDB, "MDTMASTER", "MDTMASTER.IDMANDAT", "", False)

            ' The transaction starts only after the selection is resolved, and all batches below
            ' commit together.
            iTransLevel = oCnxDB.BeginTrans()

            'plus de traitement en mode synchrone
            If (String.Compare(sNB_REF_ALL, "ALL") = 0) Then

                ' In ALL mode, the update runs only when a decoded selection exists. Otherwise
                ' nothing is updated and p_lngRecAffected stays 0.
                If Not String.IsNullOrEmpty(sNB_REF_RQ) Then

                    'MAJ DU STATUS DONT L'ID EST EXCLU
                    sSql.Append("UPDATE MDTMASTER SET ID_LAST_ACTION = ")
                    sSql.Append(sTargetStatus)
                    sSql.Append(",STATUS = ")
                    sSql.Append(p_iStatus.ToString)
                    'reason
                    sSql.Append(", MOTIF_LAST_MODIF = N'")
                    sSql.Append(sActionRubrique.Replace("'", "''"))
                    sSql.Append("'")
                    '  identifiant userweb
                    sSql.Append(", VUNAME_LAST_ACTION = '")
                    sSql.Append(User_Name)
                    sSql.Append("'")
                    ' etiquette de l'utilisateur
                    sSql.Append(", FULLVUNAME_LAST_ACTION = N'")
                    sSql.Append(FullUser_Name.Replace("'", "''"))
                    sSql.Append("'")
                    sSql.Append(" WHERE MDTMASTER.IDMANDAT in (")
                    ' The decoded NB_REF_RQ text is inserted as is, so it must be a valid SQL list
                    ' or subquery of mandate ids.
                    sSql.Append(sNB_REF_RQ)
                    sSql.Append(") AND STATUS in (")
                    sSql.Append(sSrcStatus)
                    sSql.Append(") AND MDTMASTER.VPNAME = '")
                    sSql.Append(Entity_Name)
                    sSql.Append("' ")
                    ' A non-empty sLstCod here lists ids to exclude from the ALL selection.
                    If (sLstCod.Length <> 0) Then
                        sSql.Append(" and MDTMASTER.IDMANDAT not in (")
                        sSql.Append(sLstCod.ToString)
                        sSql.Append(")")
                    End If

                    oCmdDB.CommandText = sSql.ToString()
                    oCmdDB.Execute(vAffectedValue, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    ' A single statement covers the whole selection, so its RecordsAffected count
                    ' is the total.
                    p_lngRecAffected = CLng(vAffectedValue)

                End If


            Else 'ajax

                ' Element 0 of TabValRet is skipped, so with one element or fewer no update runs.
                ' Each element is expected in "name=value" form.
                For II = 1 To TabValRet.GetLength(0) - 1
                    iPosEqual = TabValRet(II).IndexOf("="c)
                    If sLstCod.Length = 0 Then
                        ' Only the text after the first "=" is kept and converted with CLng. For
                        ' example, "ref=42" gives iPosEqual 3 and Substring(4, 2), which yields
                        ' 42. A non-numeric value raises an exception.
                        sLstCod.Append(CLng(TabValRet(II).Substring(iPosEqual + 1, TabValRet(II).Length - 1 - iPosEqual)))
                    Else
                        sLstCod.Append(",")
                        sLstCod.Append(CLng(TabValRet(II).Substring(iPosEqual + 1, TabValRet(II).Length - 1 - iPosEqual)))
                    End If
                    'construction de l'expression SQL par groupe de clés primaires
                    If sLstCod.Length > 2500 Or II = TabValRet.GetLength(0) - 1 Then
                        'MAJ DU STATUS DONT L'ID EST INCLU
                        sSql.Append("UPDATE MDTMASTER SET ID_LAST_ACTION = ")
                        ' A batch is flushed once the id list passes 2500 characters, or at the
                        ' last element. This keeps each IN list bounded while one transaction
                        ' still covers all batches.
                        sSql.Append(sTargetStatus)
                        sSql.Append(",STATUS = ")
                        sSql.Append(p_iStatus.ToString)
                        'reason
                        sSql.Append(", MOTIF_LAST_MODIF = N'")
                        sSql.Append(sActionRubrique.Replace("'", "''"))
                        sSql.Append("'")
                        '  identifiant userweb
                        sSql.Append(", VUNAME_LAST_ACTION = '")
                        sSql.Append(User_Name)
                        sSql.Append("'")
                        ' etiquette de l'utilisateur
                        sSql.Append(", FULLVUNAME_LAST_ACTION = N'")
                        sSql.Append(FullUser_Name.Replace("'", "''"))
                        sSql.Append("'")
                        sSql.Append(" WHERE MDTMASTER.IDMANDAT in (")
                        sSql.Append(sLstCod.ToString)
                        sSql.Append(") AND STATUS in (")
                        sSql.Append(sSrcStatus)
                        sSql.Append(") AND MDTMASTER.VPNAME = '")
                        sSql.Append(Entity_Name)
                        sSql.Append("' ")

                        oCmdDB.CommandText = sSql.ToString()
                        sSql.Remove(0, sSql.Length)
                        oCmdDB.Execute(vAffectedValue, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        ' The counts from each batch are summed into the caller's total.
                        p_lngRecAffected = p_lngRecAffected + CLng(vAffectedValue)
                        ' The id list is emptied so that the next batch starts fresh.
                        sLstCod.Remove(0, sLstCod.Length)
                    End If
                Next II

            End If

            ' The commit covers every batch, so a failure in a later batch goes to the Catch path
            ' with all batches still uncommitted.
            oCnxDB.CommitTrans()
            oCmdDB = Nothing
            oCnxDB.Close()
            oCnxDB = Nothing
            ' The result becomes False, meaning success, only after the commit.
            ImplChgStatus = False
        Catch ex As Exception
            ' There is no recordset in this method, so Nothing is passed along with the command,
            ' the connection and the transaction level.
            FreeDbContext(Nothing, oCmdDB, oCnxDB, iTransLevel)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                ' The error is reported with code 61009. The stack trace is included only while
                ' WriteStackTrace is still False, as in ImplModif.
                RaiseComException("[61009]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61009]" & ex.Message)
            End If
            Exit Function
        Finally
            ' The Finally block only drops references. The connection is not closed here because
            ' the success and Catch paths have already dealt with it.
            sSql = Nothing
            sLstCod = Nothing
            sSrcStatus = Nothing
            sTargetStatus = Nothing
            sActionRubrique = Nothing
            vAffectedValue = Nothing


        End Try
    End Function

#End Region


#End Region

#End Region


End Class
