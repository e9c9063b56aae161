' Imports direct-debit mandates from an XML file and writes an XML success report and an XML
' reject report. ImplImport reads the entity's import mode and the status of control key 6. It
' then loops over each "mandate" fragment: it parses the fragment into two hashtables, loads the
' import options that apply to it through m_GetOptImp and m_GetIdIcs, and hands it to
' m_RecordMandat. m_RecordMandat may create the ICS and the debtor, then calls m_CtrlMandat and
' m_ImpMandatInDatabase. Options are cached for the whole run in one hashtable as XML strings,
' keyed by ICS id, with "0" as the generic set, and m_GetOptImpElement reads values out of them.
' In import mode 1 the whole file runs in one transaction that the first failure aborts; in any
' other mode each mandate commits or rolls back on its own.
Option Strict Off
Option Explicit On

Imports SERVEROBRLib
Imports ADODB
Imports System.Data.OleDb
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Convert
Imports Sage.Eb.Pdf.Form
Imports PAYMENT
Imports System.Web

Partial Public Class ImplMDTE
	Inherits BASE

    ' PGR-2524 START JUL-18 2018
    Private Sub m_RecordMandat(ByRef p_oCmd As Command, ByRef p_hwdRptRejectFile As StreamWriter, ByRef p_blnSuccess As Boolean, ByVal p_intI As Integer, ByRef p_oHashMandatValue As Hashtable, ByRef p_oHashMandatType As Hashtable, ByRef p_iMode As Integer, ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfRej As Integer, ByRef p_iNbOfMod As Integer, ByVal p_blnCheckIcsKey As Boolean, ByRef p_oHashOptImp As Hashtable, ByVal p_iMigrate As Boolean)
        ' PGR-2524 END JUL-18 2018

        Dim lBenefId As Integer
        ' Most of these ids are filled by reference by RecordIcs or RecordBenef and are not read
        ' again in this method.
        Dim lCodeDebtorExist As Integer
        Dim nBenefIdExist As Integer
        Dim nDebtorIdExist As Integer
        Dim nAddrIdExist As Integer
        Dim nSequence As Integer
        Dim nCreateBenefFromMdtheque As Short
        Dim nUpdateBenefFromMdtheque As Short
        Dim iICSId As Integer
        Dim iRUMId As Integer
        Dim iBankDebId As Integer
        Dim iIBANDebId As Integer
        ' Used only on the generic-options path, and only when option DBCREAICS is "1"; it is
        ' never used when the mandate already has its own ICS option set.
        Dim objIcs As New ImplIDCREANSEPA
        Dim oImp As New PAYMENT.ImplIMP
        ' Only when this becomes True does the mandate go on to control and database import; an
        ' ICS or debtor failure leaves it False.
        Dim blnIcsTreated As Boolean = False
        Dim strIcsKey As String = Nothing
        ' Set to False when the mandate's schema, mandate type and recurrence match none of the
        ' selected option lists, and passed to m_CtrlMandat so control still runs.
        Dim blnICSRecording As Boolean = True

        Try
            ' No cached option set exists for this mandate's ICS id, either because m_GetIdIcs
            ' found no ICS (IDICS is "") or because MDTEOPTIMP has no row for it, so the generic
            ' set stored under key "0" applies.
            If Not p_oHashOptImp.ContainsKey(p_oHashMandatValue.Item("IDICS").ToString) Then
                strIcsKey = "0"
                ' The option lists come from the SQL CASE in m_GetOptImp. For example, DBSCHEMA =
                ' 1 yields "B2B", so a mandate with SCHEMASDD "CORE" fails that test. Any other
                ' stored value yields "CORE/B2B/COR1", which contains all three. One matching list
                ' out of the three is enough.
                If m_GetOptImpElement("DBSCHEMA", p_oHashOptImp.Item("0").ToString()).Contains(p_oHashMandatValue.Item("SCHEMASDD").ToString()) OrElse m_GetOptImpElement("DBTYPEMDTE", p_oHashOptImp.Item("0").ToString).Contains(p_oHashMandatValue.Item("DATE_MIGR_FLAG").ToString()) OrElse m_GetOptImpElement("DBTYPEPREL", p_oHashOptImp.Item("0").ToString).Contains(p_oHashMandatValue.Item("RECURRENCE").ToString()) Then
                    ' ICS creation is only possible here, in the generic branch, because a mandate
                    ' with its own option set already has an ICS record.
                    If String.Compare(m_GetOptImpElement("DBCREAICS", p_oHashOptImp.Item("0").ToString), "1") = 0 Then
                        With objIcs
                            .Dsn_Fi = Dsn_Fi
                            .Dsn_FiType = Dsn_FiType
                            .User_Name = User_Name
                            .FullUser_Name = FullUser_Name
                            .Entity_Name = Entity_Name
                            .Entity_Type = Entity_Type
                            ' Lets the ICS component update or create the ICS. RecordIcs sets
                            ' p_blnSuccess, and that flag decides whether the debtor step runs.
                            .SetCanUpdateCreaIcs = 1
                            .RecordIcs(p_oCmd, p_hwdRptRejectFile, p_blnSuccess, p_intI, p_oHashMandatValue, p_oHashMandatType, iICSId, iRUMId, iBankDebId, iIBANDebId, p_blnCheckIcsKey)
                        End With
                        If p_blnSuccess Then
                            ' DBCREADEB = "1" means the mandate's debtor is created or updated
                            ' through RecordBenef before the mandate itself is recorded.
                            If String.Compare(m_GetOptImpElement("DBCREADEB", p_oHashOptImp.Item("0").ToString()), "1") = 0 Then
                                ' Only modification types FREE and DEBTOR, or an empty type, touch
                                ' the debtor. Any other type skips this step but still counts as
                                ' treated.
                                If (String.Compare(p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString, "FREE") = 0) OrElse (String.Compare(p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString, "DEBTOR") = 0) OrElse String.IsNullOrEmpty(p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString()) Then
                                    ' Reads the current user's rights to create and update debtors
                                    ' into the two flags that are then passed to the beneficiary
                                    ' importer.
                                    m_GetUsrBenefRight(p_oCmd, nCreateBenefFromMdtheque, nUpdateBenefFromMdtheque, p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString)
                                    If String.Compare(m_GetOptImpElement("DBCREACODE", p_oHashOptImp.Item("0").ToString()), "1") = 0 Then
                                        ' Computes the debtor code into the mandate hashtable
                                        ' first, so RecordBenef reads the computed value.
                                        m_CalculCodeDebtor(p_oCmd, p_oHashMandatValue)
                                    End If
                                    With oImp
                                        .Dsn_Fi = Dsn_Fi
                                        .Dsn_FiType = Dsn_FiType
                                        .Entity_Name = Entity_Name
                                        .User_Name = User_Name
                                        .FullUser_Name = FullUser_Name
                                        ' DBDEDUCBIC and DBCONVIBAN arrive as "0" or "1", because
                                        ' the option query maps NULL to 0 and anything else to 1.
                                        .SetDeductBic = CShort(m_GetOptImpElement("DBDEDUCBIC", p_oHashOptImp.Item("0").ToString()))
                                        .SetUpdateBenefFromMdtheque = nUpdateBenefFromMdtheque
                                        .SetCreateBenefFromMdtheque = nCreateBenefFromMdtheque
                                        Dim iConvIBAN As Integer = CInt(m_GetOptImpElement("DBCONVIBAN", p_oHashOptImp.Item("0").ToString))
                                        If String.Compare(m_GetOptImpElement("DBACTIVDEB", p_oHashOptImp.Item("0").ToString()), "1") = 0 Then
                                            ' Without DBACTIVDEB = "1" this setter is not called,
                                            ' so the importer keeps its own default for new
                                            ' debtors.
                                            .SetCreateBenefValidFromMdtheque = CShort(1)
                                        End If
                                        ' RecordBenef overwrites p_blnSuccess, which now decides
                                        ' between continuing and rejecting.
                                        .RecordBenef(p_oCmd, p_hwdRptRejectFile, p_blnSuccess, p_intI, iConvIBAN, p_oHashMandatValue, p_oHashMandatType, lBenefId, lCodeDebtorExist, nBenefIdExist, nDebtorIdExist, nAddrIdExist, nSequence)
                                    End With
                                    If p_blnSuccess Then
                                        blnIcsTreated = True
                                    Else
                                        ' m_MandatRptRej writes the reject entry and raises
                                        ' p_iNbOfRej by reference. blnIcsTreated stays False and
                                        ' p_blnSuccess stays False, so ImplImport rolls back.
                                        m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "BENEF_ERROR", "", p_iNbOfRej)
                                    End If
                                Else
                                    blnIcsTreated = True
                                End If
                            Else
                                blnIcsTreated = True
                            End If
                        Else
                            ' ICS creation failed. The mandate is rejected without any debtor or
                            ' mandate write.
                            m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "ICS_ERROR", "", p_iNbOfRej)
                        End If
                    Else
                        ' Generic options without ICS creation: the same debtor step as above,
                        ' with every option read from set "0".
                        If String.Compare(m_GetOptImpElement("DBCREADEB", p_oHashOptImp.Item("0").ToString()), "1") = 0 Then
                            If (String.Compare(p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString, "FREE") = 0) OrElse (String.Compare(p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString, "DEBTOR") = 0) OrElse String.IsNullOrEmpty(p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString()) Then
                                m_GetUsrBenefRight(p_oCmd, nCreateBenefFromMdtheque, nUpdateBenefFromMdtheque, p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString)
                                If String.Compare(m_GetOptImpElement("DBCREACODE", p_oHashOptImp.Item("0").ToString()), "1") = 0 Then
                                    m_CalculCodeDebtor(p_oCmd, p_oHashMandatValue)
                                End If
                                With oImp
                                    .Dsn_Fi = Dsn_Fi
                                    .Dsn_FiType = Dsn_FiType
                                    .Entity_Name = Entity_Name
                                    .User_Name = User_Name
                                    .FullUser_Name = FullUser_Name
                                    .SetDeductBic = CShort(m_GetOptImpElement("DBDEDUCBIC", p_oHashOptImp.Item("0").ToString()))
                                    Dim iConvIBAN As Integer = CInt(m_GetOptImpElement("DBCONVIBAN", p_oHashOptImp.Item("0").ToString))
                                    .SetUpdateBenefFromMdtheque = nUpdateBenefFromMdtheque
                                    .SetCreateBenefFromMdtheque = nCreateBenefFromMdtheque
                                    If String.Compare(m_GetOptImpElement("DBACTIVDEB", p_oHashOptImp.Item("0").ToString()), "1") = 0 Then
                                        .SetCreateBenefValidFromMdtheque = CShort(1)
                                    End If
                                    .RecordBenef(p_oCmd, p_hwdRptRejectFile, p_blnSuccess, p_intI, iConvIBAN, p_oHashMandatValue, p_oHashMandatType, lBenefId, lCodeDebtorExist, nBenefIdExist, nDebtorIdExist, nAddrIdExist, nSequence)
                                End With
                                If p_blnSuccess Then
                                    blnIcsTreated = True
                                Else
                                    m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "BENEF_ERROR", "", p_iNbOfRej)
                                End If
                            Else
                                blnIcsTreated = True
                            End If
                        Else
                            blnIcsTreated = True
                        End If
                    End If

                Else
                    ' No option list matched the mandate. It still goes to control and import, but
                    ' m_CtrlMandat is told the ICS options were not applied.
                    blnIcsTreated = True
                    blnICSRecording = False
                End If
            Else
                ' strIcsKey tells m_CtrlMandat which cached option set to use: "0" for generic,
                ' otherwise the ICS id.
                strIcsKey = p_oHashMandatValue.Item("IDICS").ToString
                ' Same three-list test as the generic branch, but against this ICS's own option
                ' set. No ICS creation is attempted here.
                If m_GetOptImpElement("DBSCHEMA", p_oHashOptImp.Item(strIcsKey).ToString()).Contains(p_oHashMandatValue.Item("SCHEMASDD").ToString()) OrElse m_GetOptImpElement("DBTYPEMDTE", p_oHashOptImp.Item(strIcsKey).ToString).Contains(p_oHashMandatValue.Item("DATE_MIGR_FLAG").ToString()) OrElse m_GetOptImpElement("DBTYPEPREL", p_oHashOptImp.Item(strIcsKey).ToString).Contains(p_oHashMandatValue.Item("RECURRENCE").ToString()) Then

                    If String.Compare(m_GetOptImpElement("DBCREADEB", p_oHashOptImp.Item(strIcsKey).ToString()), "1") = 0 Then
                        If (String.Compare(p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString, "FREE") = 0) OrElse (String.Compare(p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString, "DEBTOR") = 0) OrElse String.IsNullOrEmpty(p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString()) Then
                            m_GetUsrBenefRight(p_oCmd, nCreateBenefFromMdtheque, nUpdateBenefFromMdtheque, p_oHashMandatValue.Item("KEY/TYPEMODIF").ToString)
                            If String.Compare(m_GetOptImpElement("DBCREACODE", p_oHashOptImp.Item(strIcsKey).ToString()), "1") = 0 Then
                                m_CalculCodeDebtor(p_oCmd, p_oHashMandatValue)
                            End If
                            With oImp
                                .Dsn_Fi = Dsn_Fi
                                .Dsn_FiType = Dsn_FiType
                                .Entity_Name = Entity_Name
                                .User_Name = User_Name
                                .FullUser_Name = FullUser_Name
                                .SetDeductBic = CShort(m_GetOptImpElement("DBDEDUCBIC", p_oHashOptImp.Item(strIcsKey).ToString()))
                                Dim iConvIBAN As Integer = CInt(m_GetOptImpElement("DBCONVIBAN", p_oHashOptImp.Item(strIcsKey).ToString))
                                .SetUpdateBenefFromMdtheque = nUpdateBenefFromMdtheque
                                .SetCreateBenefFromMdtheque = nCreateBenefFromMdtheque
                                If String.Compare(m_GetOptImpElement("DBACTIVDEB", p_oHashOptImp.Item(strIcsKey).ToString()), "1") = 0 Then
                                    .SetCreateBenefValidFromMdtheque = CShort(1)
                                End If
                                .RecordBenef(p_oCmd, p_hwdRptRejectFile, p_blnSuccess, p_intI, iConvIBAN, p_oHashMandatValue, p_oHashMandatType, lBenefId, lCodeDebtorExist, nBenefIdExist, nDebtorIdExist, nAddrIdExist, nSequence)
                            End With
                            If p_blnSuccess Then
                                blnIcsTreated = True
                            Else
                                m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "BENEF_ERROR", "", p_iNbOfRej)
                            End If
                        Else
                            blnIcsTreated = True
                        End If
                    Else
                        blnIcsTreated = True
                    End If

                Else
                    blnIcsTreated = True
                    blnICSRecording = False
                End If
            End If
            ' Control runs before the database write, and a failed control skips the write. Both
            ' calls overwrite p_blnSuccess, which ImplImport reads to commit or roll back.
            If blnIcsTreated Then
                p_blnSuccess = m_CtrlMandat(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, p_oCmd, p_iMode, p_iNbOfRej, p_blnCheckIcsKey, p_oHashOptImp, strIcsKey, blnICSRecording, p_iMigrate)
                If p_blnSuccess Then
                    p_blnSuccess = m_ImpMandatInDatabase(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, p_oCmd, p_iMode, p_oHashMandatType, p_iNbOfCrea, p_iNbOfMod)
                End If
            End If
        Catch ex As Exception
            ' WriteStackTrace is shared, so only the first exception raised attaches its stack
            ' trace inside an XML comment. Later ones carry just the coded message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[61013]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61013]" & ex.Message)
            End If
        Finally
            ' Releases the helper objects whether or not an exception was raised.
            objIcs = Nothing
            oImp = Nothing
            strIcsKey = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Parses an option XML string built by m_GetOptImp and returns the text of
    ''' /optimp/&lt;element&gt;. It returns "" when the option string is empty, for example the
    ''' generic set when no generic row exists.
    ''' </summary>
    Private Function m_GetOptImpElement(p_strXmlElmnt As String, p_strXmlOpt As String) As String
        Dim oXml As XPathNavigator = Nothing
        Dim oStream As MemoryStream = Nothing
        Dim oEncoding As New UTF8Encoding
        Dim strReturn As String = ""
        ' In Visual Basic a string compared with Nothing equals "", so this test skips both
        ' Nothing and empty input.
        If Not p_strXmlOpt = Nothing AndAlso p_strXmlOpt <> "" Then
            ' The string is turned into UTF-8 bytes because XPathDocument reads from a stream
            ' here.
            oStream = New IO.MemoryStream(oEncoding.GetBytes(p_strXmlOpt), True)
            oXml = (New XPathDocument(oStream)).CreateNavigator
            ' GetTagValue from the base class reads the single value at the given path.
            strReturn = MyBase.GetTagValue("/optimp/" & p_strXmlElmnt, oXml)
            oStream.Dispose()
            oStream = Nothing
            oXml = Nothing
        End If
        oEncoding = Nothing
        Return strReturn
    End Function

    ''' <summary>
    ''' Finds the ICS record matching the mandate's country, control key, code and creditor id
    ''' within the current entity. It writes its IDICS back into the mandate hashtable, or "" when
    ''' none exists, and m_GetOptImp and m_RecordMandat rely on that value.
    ''' </summary>
    Public Sub m_GetIdIcs(ByRef p_oCmd As Command, ByRef p_oHashMandatValue As Hashtable)

        Dim strQuery As New StringBuilder("", 2048)
        Dim oRs As Recordset = Nothing

        Try

            strQuery.Append("SELECT IDICS FROM ICS WHERE COUNTRY = N'")
            ' Each value is cast to text and has its single quotes doubled before being placed in
            ' the N'...' literal, so a quote in the data stays inside the string.
            strQuery.Append(Convert.ToString(p_oHashMandatValue.Item("COUNTRY")).Replace("'", "''"))
            strQuery.Append("' AND KEYCTRL = N'")
            strQuery.Append(Convert.ToString(p_oHashMandatValue.Item("KEYCTRL")).Replace("'", "''"))
            strQuery.Append("' AND CODE = N'")
            strQuery.Append(Convert.ToString(p_oHashMandatValue.Item("CODE")).Replace("'", "''"))
            strQuery.Append("' AND IDCREAN = N'")
            strQuery.Append(Convert.ToString(p_oHashMandatValue.Item("IDCREAN")).Replace("'", "''"))
            strQuery.Append("'")
            'V12.1 20/12/2016 PGR-1917 Debut
            'filtre sur l'enité
            strQuery.Append(" AND VPNAME = '")
            ' Restricts the lookup to the current entity; a Nothing entity name becomes "".
            strQuery.Append(If(Entity_Name, "").Replace("'", "''"))
            strQuery.Append("'")
            'fin
            p_oCmd.CommandText = strQuery.ToString
            ' Clears the builder once the text has been handed to the command.
            strQuery.Remove(0, strQuery.Length)
            oRs = p_oCmd.Execute()
            ' Only the first returned row is used if several ICS records match.
            If Not oRs.EOF Then
                p_oHashMandatValue.Item("IDICS") = oRs.Fields("IDICS").Value.ToString
            Else
                p_oHashMandatValue.Item("IDICS") = ""
            End If
            oRs.Close()
            oRs = Nothing


        Catch ex As Exception

            ' Frees the recordset before the error is raised again under code 61027.
            FreeDbContext(oRs, Nothing, Nothing)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[61027]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61027]" & ex.Message)
            End If
        Finally
            strQuery = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the mandate's ICS id, then makes sure the import options it needs are cached as XML
    ''' strings: the generic set under "0" and, if the ICS has its own MDTEOPTIMP row, a set under
    ''' its id. Each set is queried at most once per run when it exists.
    ''' </summary>
    Private Sub m_GetOptImp(ByRef p_oCmd As Command, ByRef p_oHashMandatValue As Hashtable, ByRef p_oHashOptImp As Hashtable)

        Dim strQuery As New StringBuilder("", 2048)
        Dim oRs As Recordset = Nothing
        Dim strXmlResult As New StringBuilder("", 2048)

        Try

            'V12 19/10/2015 PGR-1825 Debut
            'récup de l'xml option d'import
            m_GetIdIcs(p_oCmd, p_oHashMandatValue)
            'Générique qui regroupe tous les autres xml
            If Not p_oHashOptImp.ContainsKey("0") Then
                ' "0" is added before the query, so the generic row is looked up only once per
                ' run. If no row exists the entry stays "" and every option read from it returns
                ' "".
                p_oHashOptImp.Add("0", "")
                ' The CASE expressions turn numeric codes into the text lists tested with Contains
                ' in m_RecordMandat. For example, DBTYPEMDTE = 1 gives "MIGRATE", and any value
                ' other than 0 or 1 gives "NEW/MIGRATE". DBCONVIBAN and DBDEDUCBIC become 0 or 1
                ' according to whether they are NULL.
                strQuery.Append("SELECT IDICS,CASE WHEN DBSCHEMA = 0 THEN 'CORE' WHEN DBSCHEMA = 1 THEN 'B2B' WHEN DBSCHEMA = 3 THEN 'COR1' ELSE 'CORE/B2B/COR1' END AS DBSCHEMA,CASE WHEN DBTYPEMDTE = 0 THEN 'NEW' WHEN DBTYPEMDTE = 1 THEN 'MIGRATE' ELSE 'NEW/MIGRATE' END AS DBTYPEMDTE,CASE WHEN DBTYPEPREL = 0 THEN 'OOFF' WHEN DBTYPEPREL = 1 THEN 'RECUR' ELSE 'OOFF/RECUR' END AS DBTYPEPREL,DBCREAICS,DBCREADEB,DBACTIVDEB,CASE WHEN DBCONVIBAN IS NULL THEN 0 ELSE 1 END AS DBCONVIBAN,CASE WHEN DBDEDUCBIC IS NULL THEN 0 ELSE 1 END AS DBDEDUCBIC,DBPRESRUM,DBABSRUM,DBMODIMP,DBMODCREAN,DBMODICS,DBMODRUM,DBMODBANKDEB,DBMODIBANDEB,DBSIGN,DBSIGNACT,DBCREACODE")
                ' A row with a NULL IDICS is the entity's generic option set.
                strQuery.Append(" FROM MDTEOPTIMP WHERE IDICS IS NULL AND VPNAME = '")
                strQuery.Append(If(Entity_Name, "").Replace("'", "''"))
                strQuery.Append("'")
                p_oCmd.CommandText = strQuery.ToString
                strQuery.Remove(0, strQuery.Length)
                oRs = p_oCmd.Execute()
                If Not oRs.EOF Then
                    strXmlResult.Append("<optimp>")
                    ' The row is written between <optimp> tags, the root that m_GetOptImpElement
                    ' queries.
                    MyBase.DbDataBinding(strXmlResult, oRs)
                    strXmlResult.Append("</optimp>")
                    p_oHashOptImp.Item("0") = strXmlResult.ToString
                End If
                oRs.Close()
                oRs = Nothing
                strXmlResult.Remove(0, strXmlResult.Length)
            End If

            ' A set specific to the ICS is loaded only for a known ICS not yet cached. When no row
            ' exists no key is added, so m_RecordMandat falls back to "0" and this query runs
            ' again for the next mandate with the same ICS.
            If Not String.IsNullOrEmpty(p_oHashMandatValue.Item("IDICS").ToString()) And Not p_oHashOptImp.ContainsKey(p_oHashMandatValue.Item("IDICS").ToString) Then
                strQuery.Append("SELECT IDICS,CASE WHEN DBSCHEMA = 0 THEN 'CORE' WHEN DBSCHEMA = 1 THEN 'B2B' WHEN DBSCHEMA = 3 THEN 'COR1' ELSE 'CORE/B2B/COR1' END AS DBSCHEMA,CASE WHEN DBTYPEMDTE = 0 THEN 'NEW' WHEN DBTYPEMDTE = 1 THEN 'MIGRATE' ELSE 'NEW/MIGRATE' END AS DBTYPEMDTE,CASE WHEN DBTYPEPREL = 0 THEN 'OOFF' WHEN DBTYPEPREL = 1 THEN 'RECUR' ELSE 'OOFF/RECUR' END AS DBTYPEPREL,DBCREAICS,DBCREADEB,DBACTIVDEB,CASE WHEN DBCONVIBAN IS NULL THEN 0 ELSE 1 END AS DBCONVIBAN,CASE WHEN DBDEDUCBIC IS NULL THEN 0 ELSE 1 END AS DBDEDUCBIC,DBPRESRUM,DBABSRUM,DBMODIMP,DBMODCREAN,DBMODICS,DBMODRUM,DBMODBANKDEB,DBMODIBANDEB,DBSIGN,DBSIGNACT,DBCREACODE")
                strQuery.Append(" FROM MDTEOPTIMP WHERE ")
                strQuery.Append(" IDICS = ")
                ' IDICS is placed unquoted, as the numeric value read from the ICS table.
                strQuery.Append(p_oHashMandatValue.Item("IDICS").ToString)
                strQuery.Append(" AND VPNAME = '")
                strQuery.Append(If(Entity_Name, "").Replace("'", "''"))
                strQuery.Append("'")

                p_oCmd.CommandText = strQuery.ToString
                strQuery.Remove(0, strQuery.Length)
                oRs = p_oCmd.Execute()
                If Not oRs.EOF Then
                    strXmlResult.Append("<optimp>")
                    MyBase.DbDataBinding(strXmlResult, oRs)
                    strXmlResult.Append("</optimp>")
                    ' The key is added with a placeholder and then given the XML.
                    p_oHashOptImp.Add(p_oHashMandatValue.Item("IDICS").ToString, "")
                    p_oHashOptImp.Item(p_oHashMandatValue.Item("IDICS").ToString) = strXmlResult.ToString
                End If
                oRs.Close()
                oRs = Nothing
            End If
            ' FIN PGR-1825

        Catch ex As Exception

            ' Frees the recordset before the error is raised again under code 61026.
            FreeDbContext(oRs, Nothing, Nothing)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[61026]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61026]" & ex.Message)
            End If
        Finally
            strQuery = Nothing
            strXmlResult = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' démarre l'import
    ''' </summary>
    ''' <param name="p_strRptRejectFile">nom du fichier de rejet</param>
    ''' <param name="p_strRptSuccessFile">nom du fichier de succès</param>
    ''' <param name="p_iNbOfCrea">nombre de créations</param>
    ''' <param name="p_iNbOfMod">nombre de modifications</param>
    ''' <param name="p_iNbOfRej">nombre de rejets</param>
    ''' <param name="p_strXmlFile">nom du fichier xml à lire à partir de la serveur OBR</param>
    ''' <returns>vrai si traitement s'est bien déroulé</returns>
    Public Function ImplImport( _
        ByVal p_strRptRejectFile As String, _
        ByVal p_strRptSuccessFile As String, _
        ByRef p_iNbOfCrea As Integer, _
        ByRef p_iNbOfMod As Integer, _
        ByRef p_iNbOfRej As Integer, _
        ByVal p_strXmlFile As String, _
        ByVal p_iMigrate As Boolean) As Boolean

        ' Both writers are created at the top of the Try and disposed in the Finally if the normal
        ' close was never reached.
        Dim oRptRejectFile As StreamWriter = Nothing
        Dim oRptSuccessFile As StreamWriter = Nothing
        Dim strInitXmlFusion As New StringBuilder("", 8192)
        Dim objXmlFusionRead As Object = Nothing
        Dim iLine As Integer
        Dim iMode As Integer
        Dim iXmlRecIndex As Integer
        Dim lXmlFile As FastXmlFile = Nothing
        Dim oXml As XPathNavigator = Nothing
        Dim oStream As MemoryStream = Nothing
        Dim oEncoding As New UTF8Encoding
        Dim oConn As New ADODB.Connection
        Dim oCmd As New ADODB.Command
        Dim oRs As Recordset = Nothing
        Dim blnSuccess As Boolean
        Dim oHashMandatValue As New Hashtable(50)
        Dim oHashMandatType As New Hashtable(50)
        Dim oHashOptImp As New Hashtable(50)
        Dim blnRollBack As Boolean = False
        Dim lTransNbr As Integer = 0
        Dim blnControlkey6 As Boolean = False

        ' Default result; a failure is reported by raising a COM exception, not by returning
        ' False.
        ImplImport = True

        Try

            iMode = 0
            ' CreateText overwrites any existing report file. AutoFlush keeps each written line on
            ' disk even if the import stops partway.
            oRptRejectFile = File.CreateText(p_strRptRejectFile)
            oRptSuccessFile = File.CreateText(p_strRptSuccessFile)
            oRptRejectFile.AutoFlush = True
            oRptSuccessFile.AutoFlush = True
            ' Each report is one XML document whose <root> element is closed after the loop.
            oRptRejectFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")
            oRptSuccessFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")

            ' The fast reader returns the XML text of one "mandate" element at a time. An empty
            ' result ends the loop.
            lXmlFile = New FastXmlFileClass
            lXmlFile.SetDoc(p_strXmlFile)
            objXmlFusionRead = lXmlFile.FirstXMLValue("mandate")

            InitCommand(oCmd, True)
            ' Client-side cursors are chosen before the connection opens.
            oConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oConn.Open(Dsn_Fi)
            InitConnection(oConn)
            oCmd.ActiveConnection = oConn

            ' The import is refused unless the entity has the MASTERMDTE access right.
            If Not IsMdtAccess(Entity_Name, oCmd, "MASTERMDTE") Then RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")

            ' An entity type of -1 is treated as unknown and is loaded from the database once.
            If Entity_Type = -1 Then Entity_Type = GetEntityType(oCmd, Entity_Name)

            'Mode d'import
            oCmd.CommandText = "SELECT IMPMODE FROM MDTEMODEIMP WHERE VPNAME = '" & If(Entity_Name, "").Replace("'", "''") & "' "
            ' Import mode stays 0 when the entity has no MDTEMODEIMP row.
            oRs = oCmd.Execute
            If Not oRs.EOF Then
                iMode = CInt(oRs.Fields("IMPMODE").Value)
            End If

            oRs.Close()
            oRs = Nothing

            ' Mode 1 opens one transaction for the whole file and marks the success report with
            ' <modeglobal/>.
            If iMode = 1 Then
                lTransNbr = oConn.BeginTrans()

                oRptSuccessFile.WriteLine("<modeglobal/>")
            End If

            ' The status of control key 6 for the entity is passed down to m_RecordMandat and on
            ' to RecordIcs and m_CtrlMandat. It stays False when there is no row.
            oCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE VPNAME = '" & If(Entity_Name, "").Replace("'", "''") & "' AND IDKEY = 6"
            oRs = oCmd.Execute
            If Not oRs.EOF Then
                blnControlkey6 = CBool(oRs.Fields("STATUS").Value)
            End If
            oRs.Close()
            oRs = Nothing

            ' iLine numbers mandates from 1 in the order read, for the report entries.
            iLine = 1

            p_iNbOfCrea = 0
            p_iNbOfMod = 0
            p_iNbOfRej = 0
            lXmlFile.XMLHeader.ToString()

            ' objXmlFusionRead holds the current mandate fragment as text; the loop stops at the
            ' first empty one.
            While Not String.IsNullOrEmpty(objXmlFusionRead.ToString())

                ' In any mode other than 1, each mandate gets its own transaction.
                If iMode <> 1 Then lTransNbr = oConn.BeginTrans()

                blnSuccess = False
                ' iXmlRecIndex starts at 0 for each mandate. It is passed by reference as
                ' m_RecordMandat's p_iMode and then to the success report.
                iXmlRecIndex = 0

                ' The fragment is wrapped with an XML declaration and a mandate_list root so it
                ' parses as a standalone document.
                strInitXmlFusion.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                strInitXmlFusion.Append("<mandate_list>")
                strInitXmlFusion.Append(objXmlFusionRead.ToString)
                strInitXmlFusion.Append("</mandate_list>")
                oStream = New IO.MemoryStream(oEncoding.GetBytes(strInitXmlFusion.ToString), True)
                oXml = (New XPathDocument(oStream)).CreateNavigator

                Try

                    ' Fills the value and type hashtables from the fragment; the option load and
                    ' recording that follow read from them.
                    m_GetMandatValue(oHashMandatValue, oXml, oHashMandatType)

                    m_GetOptImp(oCmd, oHashMandatValue, oHashOptImp)

                    m_RecordMandat(oCmd, oRptRejectFile, blnSuccess, iLine, oHashMandatValue, _
                                    oHashMandatType, iXmlRecIndex, p_iNbOfCrea, p_iNbOfRej, p_iNbOfMod, _
                                    blnControlkey6, oHashOptImp, p_iMigrate)
                    ' Success commits the mandate's own transaction, or in mode 1 leaves the
                    ' global one open, and then writes the success entry.
                    If blnSuccess Then

                        If iMode <> 1 Then oConn.CommitTrans()

                        m_GenXmlRptMandatSuccess(oHashMandatValue, oRptSuccessFile, iLine, iXmlRecIndex)

                    Else
                        ' Failure in per-mandate mode rolls back only this mandate and the loop
                        ' continues with the next one.
                        If iMode <> 1 Then oConn.RollbackTrans()

                        ' In mode 1 one failure undoes the whole file. Creation and modification
                        ' counts return to 0, the reject count is kept, and the loop stops.
                        If iMode = 1 Then
                            p_iNbOfCrea = 0
                            p_iNbOfMod = 0
                            oConn.RollbackTrans()
                            blnRollBack = True
                            Exit While
                        End If
                    End If

                Catch ex As Exception
                    ' The reject entry is built from the parsed fragment with the exception
                    ' message. If writing it fails too, the message goes to the event log.
                    Try
                        m_MandatRptRej(oXml, oRptRejectFile, iLine, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)
                    Catch
                        MyBase.WriteEventLog("MANDATE", ex.Message, 2)
                    End Try

                    ' Same rollback rules as an unsuccessful mandate: per-mandate rollback, or in
                    ' mode 1 a global rollback and stop.
                    If iMode <> 1 Then oConn.RollbackTrans()

                    If iMode = 1 Then
                        p_iNbOfCrea = 0
                        p_iNbOfMod = 0
                        oConn.RollbackTrans()
                        blnRollBack = True
                        Exit While
                    End If
                End Try

                ' Clears the per-mandate buffer and stream before the next fragment is read and
                ' the line number advances.
                strInitXmlFusion.Remove(0, strInitXmlFusion.Length)
                objXmlFusionRead = Nothing
                oStream.Dispose()
                oStream = Nothing
                oXml = Nothing
                objXmlFusionRead = lXmlFile.NextXMLValue()
                iLine = iLine + 1

            End While

            ' Closes both report roots before the files are closed.
            oRptSuccessFile.WriteLine("</root>")
            oRptRejectFile.WriteLine("</root>")
            oRptRejectFile.Close()
            oRptRejectFile.Dispose()
            oRptSuccessFile.Close()
            oRptSuccessFile.Dispose()

            ' The global transaction of mode 1 is committed only when no mandate forced a
            ' rollback.
            If iMode = 1 AndAlso Not blnRollBack Then
                oConn.CommitTrans()
            End If

            oCmd = Nothing
            oConn.Close()
            oConn = Nothing
            ImplImport = True

        Catch ex As Exception

            ' Releases the recordset, command and connection, passing the transaction number,
            ' before the error is raised again under code 61011.
            FreeDbContext(oRs, oCmd, oConn, lTransNbr)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[61011]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61011]" & ex.Message)
            End If
        Finally
            ' Disposes the report writers if the normal close above was never reached.
            If Not oRptRejectFile Is Nothing Then
                oRptRejectFile.Dispose()
                oRptRejectFile = Nothing
            End If
            If Not oRptSuccessFile Is Nothing Then
                oRptSuccessFile.Dispose()
                oRptSuccessFile = Nothing
            End If
            oHashMandatValue = Nothing
            oHashMandatType = Nothing
            oHashOptImp = Nothing
            objXmlFusionRead = Nothing
            strInitXmlFusion = Nothing
            lXmlFile = Nothing
            oXml = Nothing
            oStream = Nothing
            oEncoding = Nothing
        End Try

    End Function

End Class
