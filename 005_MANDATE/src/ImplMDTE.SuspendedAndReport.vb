Option Strict Off
Option Explicit On

Imports System.Xml
Imports ADODB
Imports System.Text

Partial Public Class ImplMDTE
    Inherits BASE

#Region "ImplMDTE Private Declarations"

#Region "ImplMDTE Structures"
#End Region

#End Region

#Region "ImplMDTE Constants Definitions"
#End Region

#Region "ImplMDTE Events Definitions"
#End Region

#Region "ImplMDTE Interface Implementations"
#End Region

#Region "ImplMDTE Interface Implementations"

    '*******************************************************************************
    'Routine ListTrnSus
    'Description : Returns suspended bank transfers
    'output      : Transfers list (XML)
    '*******************************************************************************
    Public Function ImplListTrnSus(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strIdMdte As String) As String
        '-- Array that receives the results of the request
        Dim p_oRows As System.Array = Nothing
        '-- String builder
        Dim m_sbResult As New StringBuilder("", 4096)
        Dim m_sbRequest As New StringBuilder("", 1024)
        Dim m_sbRequestPageinated As New StringBuilder("", 1024)
        '-- ADO DB command and connection objects
        Dim m_cnADODB As New ADODB.Connection
        Dim m_cmADODB As New ADODB.Command
        Dim m_rsADODB As ADODB.Recordset = Nothing
        Dim m_iRow As Integer

        ImplListTrnSus = ""

        Try
            '-- Inits the command coonection
            Call InitCommand(m_cmADODB, True)
            '-- Set cursor location On Client
            m_cnADODB.CursorLocation = CursorLocationEnum.adUseClient
            '-- Opens the connection
            Call m_cnADODB.Open(DSN_FI)
            '-- Allows several active records in the connection
            Call InitConnection(m_cnADODB)
            '-- Binds the command with the opened connection
            m_cmADODB.ActiveConnection = m_cnADODB
            ' Checked before any query, so a non-master entity never reads transfers.
            If Not IsMdtAccess(ENTITY_NAME, m_cmADODB, "MASTERMDTE") Then
                '-- You aren't the master entity , so you don't show outemets
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            '_ -- Requêtes SQL de récupération des virements en attente de validation ainsi que la liste des id à traiter
            '--
            '-- SELECT COUNT(*) AS NUMELMNT FROM VIR WHERE VIR.VIR_TYPE = 6 AND VIR.STATUS = 10 AND VIR.IDMANDAT IN (SELECT IDMANDAT FROM MANDAT WHERE IDMANDATORI = XX) AND VIR.VPNAME = ENTITY_NAME
            '-- SELECT IDTRSVIR,LIBELLE,BANKEMET,BENEF_NAME,OP_DATE,REFERENCE,AMOUNT,CURRENCY_AMOUNT FROM VIR WHERE VIR.VIR_TYPE = 6 AND VIR.STATUS = 10 AND VIR.IDMANDAT IN (SELECT IDMANDAT FROM MANDAT WHERE IDMANDATORI = XX) AND VIR.VPNAME = ENTITY_NAME

            m_sbRequest.Append("SELECT COUNT(*) AS NUMELMNT FROM VIR,CAT_TRANS_PAY WHERE CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND VIR.VIR_TYPE = 6 AND VIR.STATUS = 10 AND VIR.IDMANDAT IN (SELECT IDMANDAT FROM MANDAT WHERE IDMANDATORI = ")
            ' Parsing to Long and back means only digits reach the SQL text. An empty or
            ' non-numeric id fails here and is raised as [61047].
            m_sbRequest.Append(Long.Parse(p_strIdMdte).ToString)
            m_sbRequest.Append(") AND VIR.VPNAME = '")
            ' Quotes are doubled so the entity name stays inside the SQL literal.
            m_sbRequest.Append(ENTITY_NAME.Replace("'", "''"))
            m_sbRequest.Append("'")

            ' Must keep the same filters as the count query, or the total sent to the client will
            ' not match the rows listed.
            m_sbRequestPageinated.Append("SELECT VIR.IDTRSVIR,CAT_TRANS_PAY.LIBELLE,VIR.BANKEMET,VIR.BENEF_NAME,VIR.OP_DATE,VIR.REFERENCE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT FROM VIR,CAT_TRANS_PAY WHERE CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND VIR.VIR_TYPE = 6 AND VIR.STATUS = 10 AND VIR.IDMANDAT IN (SELECT IDMANDAT FROM MANDAT WHERE IDMANDATORI = ")
            m_sbRequestPageinated.Append(Long.Parse(p_strIdMdte).ToString)
            m_sbRequestPageinated.Append(") AND VIR.VPNAME = '")
            m_sbRequestPageinated.Append(ENTITY_NAME.Replace("'", "''"))
            m_sbRequestPageinated.Append("'")

            '-- PAGINATION !
            '-- Computes the result pagination query, updated the main query, and gets the total results for the client automation
            m_sbResult.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, m_sbRequest.ToString, m_cmADODB, ""))

            '-- Reads the order ID list
            m_cmADODB.CommandText = m_sbRequestPageinated.ToString
            m_sbRequestPageinated.Remove(0, m_sbRequestPageinated.Length)
            m_rsADODB = m_cmADODB.Execute
            '-- Empty list
            If m_rsADODB.EOF = False Then
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    '-- Moves the recordsset cursor to the first element of the page, ie (Page - 1) * NbResultByPage
                    m_rsADODB.Move((CType(p_strCurrentPage, Integer) - 1) * CInt(p_strPageSize), System.Reflection.Missing.Value)
                    ' GetRows gives an array indexed (field, row) with fields in SELECT order. The
                    ' last page may hold fewer rows than the page size, so the loop bounds use
                    ' GetLength(1).
                    p_oRows = m_rsADODB.GetRows(CType(p_strPageSize, Integer))
                Else
                    p_oRows = m_rsADODB.GetRows(CType(p_strPageSize, Integer))
                End If

                Call m_rsADODB.Close()
                m_rsADODB = Nothing

                '-- Reads the results and formats them in an XML buffer
                Call m_sbResult.Append("<list>")
                'Reads the results and formats them in an XML buffer
                For m_iRow = 0 To p_oRows.GetLength(1) - 1
                    Call m_sbResult.Append("<item>")

                    '-- Ajout du numéro
                    Call m_sbResult.Append("<num>")
                    Call m_sbResult.Append(p_oRows.GetValue(0, m_iRow))
                    Call m_sbResult.Append("</num>")

                    '-- Ajout du label
                    Call m_sbResult.Append("<label><![CDATA[")
                    ' Text columns go in CDATA so "&" or "<" in names does not break the XML; the
                    ' numeric id does not need it.
                    Call m_sbResult.Append(p_oRows.GetValue(1, m_iRow))
                    Call m_sbResult.Append("]]></label>")

                    '-- Ajout de la banque du bénéficiare
                    Call m_sbResult.Append("<bnk><![CDATA[")
                    Call m_sbResult.Append(p_oRows.GetValue(2, m_iRow))
                    Call m_sbResult.Append("]]></bnk>")

                    '-- Ajout du nom du bénéficiaire
                    Call m_sbResult.Append("<cpt><![CDATA[")
                    Call m_sbResult.Append(p_oRows.GetValue(3, m_iRow))
                    Call m_sbResult.Append("]]></cpt>")

                    '-- Ajout de la date de paiement
                    Call m_sbResult.Append("<date>")
                    ' A null date leaves an empty <date></date> element.
                    If p_oRows.GetValue(4, m_iRow) IsNot DBNull.Value Then
                        ' LCID 1033 gets month-first dates and every other locale gets day-first.
                        ' For example, 31 January 2009 becomes 01/31/2009 or 31/01/2009.
                        If GetThreadLocale() = 1033 Then
                            Call m_sbResult.Append(CType(p_oRows.GetValue(4, m_iRow), Date).ToString("MM/dd/yyyy"))
                        Else
                            Call m_sbResult.Append(CType(p_oRows.GetValue(4, m_iRow), Date).ToString("dd/MM/yyyy"))
                        End If

                    End If
                    Call m_sbResult.Append("</date>")

                    '-- Ajout de la référence
                    Call m_sbResult.Append("<ref><![CDATA[")
                    Call m_sbResult.Append(p_oRows.GetValue(5, m_iRow))
                    Call m_sbResult.Append("]]></ref>")

                    '-- Ajout du montant
                    If p_oRows.GetValue(6, m_iRow) IsNot DBNull.Value AndAlso
                    p_oRows.GetValue(7, m_iRow) IsNot DBNull.Value Then
                        ' The whole <a> element is left out when either the amount or the currency
                        ' is null. The amount is rounded to 3 decimals before formatting and
                        ' followed by the currency code.
                        Call m_sbResult.Append("<a><![CDATA[")
                        Call m_sbResult.Append(Me.FormatISOAmount(p_oRows.GetValue(7, m_iRow).ToString, Math.Round(Me.AmountToDbl(p_oRows.GetValue(6, m_iRow).ToString), 3)))
                        Call m_sbResult.Append(" ")
                        Call m_sbResult.Append(p_oRows.GetValue(7, m_iRow))
                        Call m_sbResult.Append("]]></a>")
                    End If

                    Call m_sbResult.Append("</item>")
                Next
                Call m_sbResult.Append("</list>")
            Else
                ' With no rows, only the pagination output is returned and no <list> element is
                ' written.
                m_rsADODB = Nothing
            End If

            '-- Closes and releases the objects
            m_cmADODB = Nothing
            m_cnADODB.Close()
            m_cnADODB = Nothing

            '-- return the output buffer
            ImplListTrnSus = m_sbResult.ToString

            '-- Returns the resultset
            Exit Function
        Catch e As Exception
            ' Releases the recordset, command and connection that the success path would have
            ' closed.
            Call Me.FreeDbContext(m_rsADODB, m_cmADODB, m_cnADODB, 0)
            ' The stack trace goes out, inside an XML comment, only while WriteStackTrace is
            ' False. Setting it here makes later errors carry only the message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[61047]" + e.Message + "<!--" + e.StackTrace + "-->")
            Else
                Call RaiseComException("[61047]" + e.Message)
            End If
        Finally
            '-- Releases the objects
            m_sbRequest = Nothing
            m_sbRequestPageinated = Nothing
            If p_oRows IsNot Nothing Then
                Call Array.Clear(p_oRows, 0, p_oRows.Length)
                p_oRows = Nothing
            End If
        End Try
    End Function


    '*******************************************************************************
    'Routine M_GeneratePdfFile
    'Description : Generates a PDF file with CrystalReport
    '*******************************************************************************
    Private Sub m_GeneratePdfFile(ByVal p_strParams As String, ByVal p_iInfoLang As Integer, ByVal p_strPdfFileName As String)
        Dim m_rptReport As CrystalDecisions.CrystalReports.Engine.ReportDocument = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim m_scrField As CrystalDecisions.ReportAppServer.DataDefModel.ISCRField

        '-- Créer un objet 'DataController' à partir du rapport ouvert ou chargé
        Dim m_dctDtaController As CrystalDecisions.ReportAppServer.Controllers.DataDefController = Nothing
        Dim m_ffField As CrystalDecisions.ReportAppServer.DataDefModel.FormulaField
        Dim m_Params As Array = Nothing
        Dim m_iIndex As Integer
        Dim m_iPosEqual As Integer
        Dim m_iIndField As Integer
        Dim m_strKey As String = ""
        Dim m_strValue As String = ""

        ' INSTALL_PATH is concatenated directly, so it must end with a path separator.
        Try
            '-- Chargement du report
            Call m_rptReport.Load(Me.INSTALL_PATH + "MANDAT.RPT")

            '-- Créer un objet 'DataController' à partir du rapport ouvert ou chargé
            m_dctDtaController = m_rptReport.ReportClientDocument.DataDefController

            ' Parameters arrive as "KEY=value;KEY=value". Empty segments, such as one left by a
            ' trailing ";", are skipped. The split is on the first "=" only, so "REF=A=B" gives
            ' key REF and value "A=B". A segment with no "=" makes Substring fail, and that error
            ' is raised as [61048].
            m_Params = p_strParams.Split(New Char() {";"c})
            For m_iIndex = 0 To m_Params.Length - 1
                If Not String.IsNullOrEmpty(m_Params.GetValue(m_iIndex).ToString) Then
                    m_iPosEqual = m_Params.GetValue(m_iIndex).ToString.IndexOf("="c)
                    m_strKey = m_Params.GetValue(m_iIndex).ToString.Substring(0, m_iPosEqual)
                    m_strValue = m_Params.GetValue(m_iIndex).ToString.Substring(m_iPosEqual + 1)
                    ' Each key must name a formula field in the report.
                    m_iIndField = m_dctDtaController.DataDefinition.FormulaFields.Find(m_strKey, CrystalDecisions.ReportAppServer.DataDefModel.CrFieldDisplayNameTypeEnum.crFieldDisplayNameName, CrystalDecisions.ReportAppServer.DataDefModel.CeLocale.ceLocaleUserDefault)
                    m_scrField = m_dctDtaController.DataDefinition.FormulaFields.Item(m_iIndField)
                    ' Formula fields are changed by handing the controller an edited copy
                    ' alongside the original.
                    m_ffField = m_scrField.Clone(True)
                    m_ffField.Text = m_strValue
                    m_dctDtaController.FormulaFieldController.Modify(m_scrField, m_ffField)
                End If
            Next

            '-- Traitement de la langue d'impression
            '-- Obtention du FormulaField ayant pour nom 'LANG'
            m_iIndField = m_dctDtaController.DataDefinition.FormulaFields.Find("LANG", CrystalDecisions.ReportAppServer.DataDefModel.CrFieldDisplayNameTypeEnum.crFieldDisplayNameName, CrystalDecisions.ReportAppServer.DataDefModel.CeLocale.ceLocaleUserDefault)
            ' LANG is set after the loop, so it overrides any LANG passed in the parameters.
            m_scrField = m_dctDtaController.DataDefinition.FormulaFields.Item(m_iIndField)
            '-- Créer une copie du FormulaField source
            m_ffField = m_scrField.Clone(True)
            '-- Renseigner la valeur de la sortie pour le FormulaField
            m_ffField.Text = p_iInfoLang.ToString
            '-- Affecter la sortie au FormulaField
            m_dctDtaController.FormulaFieldController.Modify(m_scrField, m_ffField)

            ' Export happens only after every formula is set, so the PDF reflects all values.
            Call m_rptReport.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, p_strPdfFileName)

        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[61048]" + e.Message + "<!--" + e.StackTrace + "-->")
            Else
                Call RaiseComException("[61048]" + e.Message)
            End If
        Finally
            m_strKey = Nothing
            m_strValue = Nothing
            If m_rptReport IsNot Nothing Then m_rptReport.Dispose()
            m_rptReport = Nothing
            m_dctDtaController = Nothing
            m_scrField = Nothing
            m_ffField = Nothing
            If m_Params IsNot Nothing Then
                Call Array.Clear(m_Params, 0, m_Params.Length)
                m_Params = Nothing
            End If
        End Try
    End Sub

    '*******************************************************************************
    'Routine m_CtrlMigrMandat
    'Description : Check if a cancellation must be sent and set the controls 
    '              required before the migration of a mandate
    'input       : 
    'output      : return Code
    '                  0 : No cancellation
    '                  x : Cancellation code
    '*******************************************************************************
    Private Function m_CtrlMigrMandat(ByRef p_oHashMandatValue As Hashtable) As Integer
        ' Falls through to 0 when no rule returns a code. Each key read here must exist, because
        ' ToString on a missing entry throws and is raised as [61049].
        Try
            ' Return codes are checked in order: 1 when SCHEMASDD is not "0" for a listed country,
            ' then 2 for the signature date, then 5 for BE. NL and ES are in both lists, so a
            ' wrong scheme hides a wrong date. Country codes are matched case-sensitively.
            If (String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "AT") = 0 OrElse
            String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "BE") = 0 OrElse
            String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "FR") = 0 OrElse
            String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "DE") = 0 OrElse
            String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "IE") = 0 OrElse
            String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "NL") = 0 OrElse
            String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "SK") = 0 OrElse
            String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "ES") = 0) Then
                If String.Compare(p_oHashMandatValue.Item("SCHEMASDD").ToString, "0") <> 0 Then
                    Return 1
                End If
            End If

            '-- Dans le cas du Luxembourg ou Espagne, date de migration mult impérativement fixé au 11/01/2009 ou 10/31/2009 (LU, ES sans SDD)
            If (String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "LU") = 0 OrElse
                (String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "NL") = 0)) Then
                ' DATE_SIGN is compared as exact text, so LU and NL must hold "11/01/2009" and ES
                ' must hold "10/31/2009", month first. Any other spelling of the same day, or a
                ' time part, returns 2.
                If String.Compare(p_oHashMandatValue.Item("DATE_SIGN").ToString, "11/01/2009") <> 0 Then
                    Return 2
                End If
            ElseIf (((String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "ES") = 0) AndAlso (String.Compare(p_oHashMandatValue.Item("DATE_SIGN").ToString, "10/31/2009") <> 0))) Then
                Return 2
            End If

            If String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "BE") = 0 Then
                If String.IsNullOrEmpty(p_oHashMandatValue.Item("REFBEFMIGR").ToString) Then
                    '-- Dans le cas de la Belgique et encore Espèce : la réf pour le DD correspond à la ref du pioutre long
                    Return 5
                End If
            Else
                '-- Ajout du code suite au déploiement des normes SEPA
                If String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "LU") = 0 Then
                    '-- Dans le cas du Luxembourg, la normes SEPA annonce la réconduction des Mandats, si la norme AOS est active
                    '-- on seeta<  pas la liberté d'ajouter le champs référence dans la page de saisie, du coup
                    '-- nous donnons à ce champs la valeur de la référence (champs référence présent dans MDT)
                    If String.IsNullOrEmpty(p_oHashMandatValue.Item("REFBEFMIGR").ToString) Then
                        ' The caller's table is changed in place: LU takes its REFERENCE as the
                        ' pre-migration reference instead of being rejected like BE.
                        p_oHashMandatValue.Item("REFBEFMIGR") = p_oHashMandatValue("REFERENCE")
                    End If
                ElseIf String.Compare(p_oHashMandatValue.Item("COUNTRY").ToString, "SK") = 0 Then
                    If String.IsNullOrEmpty(p_oHashMandatValue.Item("REFBEFMIGR").ToString) Then
                        ' SK gets a fixed placeholder instead of a cancellation code.
                        p_oHashMandatValue.Item("REFBEFMIGR") = "NOTPROVIDED"
                    End If
                End If
            End If
        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[61049]" + e.Message + "<!--" + e.StackTrace + "-->")
            Else
                Call RaiseComException("[61049]" + e.Message)
            End If
        End Try
    End Function

    '*******************************************************************************
    'Routine m_GeneratePdfFromIText
    'Description : Generate PDF file with ITEXT
    '*******************************************************************************
    Private Sub m_GeneratePdfFromIText(ByVal p_strIdMandat As String,
                                       ByRef p_strPdfFileName As String,
                                       ByVal p_strPdfFormFileName As String,
                                       ByVal p_strParams As String)
        Try
            ' The caller's variable receives the path before the fill runs, so it is already set
            ' even if filling fails.
            p_strPdfFileName = MyBase.Get_TempFileName(IO.Path.GetTempPath, "mdte" + p_strIdMandat, "pdf")
            Sage.Eb.Pdf.Form.Filler.GeneratePdfFile(p_strParams, "", p_strPdfFormFileName, p_strPdfFileName)
        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[61050]" + e.Message + "<!--" + e.StackTrace + "-->")
            Else
                Call RaiseComException("[61050]" + e.Message)
            End If
        End Try
    End Sub

#End Region

End Class
