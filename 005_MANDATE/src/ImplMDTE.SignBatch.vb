Imports System.IO

Partial Public Class ImplMDTE
    Inherits BASE

    '------------------------------------------------------------------------------------------
    ' Procedure : ImplGetSignPdfBatch
    ' Purpose   : Récupère les pdf signés des mandats dont la signature électronique a été lancée
    '             (SIGNINFO = "<statut>;<token>;<opération>", écrit par ImplSign) et dont le pdf
    '             signé n'est pas encore stocké (STATUS <> 8). Une opération terminée (COMPLETED)
    '             donne son pdf signé, stocké comme ImplInsertPdfSign le fait (STATUS 8,
    '             ID_LAST_ACTION 10); une opération non terminée est laissée pour un prochain
    '             passage; une erreur de la plateforme (ABORTED...) va dans p_strWarning.
    ' Parameters:
    '              <OUT>
    '                 p_strWarning : erreurs par mandat, "[Mandat:id] message$;$..."
    '              </OUT>
    ' Returns   : le nombre de mandats qui ont reçu leur pdf signé
    '------------------------------------------------------------------------------------------
    Public Function ImplGetSignPdfBatch(ByRef p_strWarning As String) As Integer
        Dim m_CnxBat As New ADODB.Connection
        Dim m_CmdBat As New ADODB.Command
        Dim m_RcdSet As ADODB.Recordset = Nothing
        Dim m_aRows As Array
        Dim m_iLoop As Integer
        Dim m_aSignInfo() As String
        Dim m_sPdfFile As String = ""
        Dim m_sStatus As String
        Dim m_sDateSign As String
        Dim m_lngMdtCount As Integer
        Dim m_objOtut As Sage.Eb.Mandate.Sign.OpenTrust

        ImplGetSignPdfBatch = 0
        Try
            Call InitCommand(m_CmdBat, True)

            'connexion une seule fois à la base
            m_CnxBat.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            m_CnxBat.Open(Dsn_Fi)
            InitConnection(m_CnxBat)
            m_CmdBat.ActiveConnection = m_CnxBat

            p_strWarning = ""
            m_lngMdtCount = 0
            'récupération des mandats en cours de signature électronique
            m_CmdBat.CommandText = "SELECT IDMANDAT,VPNAME,IDICS,SIGNINFO FROM MDTMASTER WHERE SIGNINFO IS NOT NULL AND STATUS <> 8"
            m_RcdSet = m_CmdBat.Execute
            If m_RcdSet.EOF = False Then
                m_aRows = m_RcdSet.GetRows
                m_RcdSet.Close()
                m_RcdSet = Nothing

                For m_iLoop = 0 To m_aRows.GetLength(1) - 1
                    Try
                        m_aSignInfo = m_aRows.GetValue(3, m_iLoop).ToString.Split(";"c)
                        If m_aSignInfo.Length < 3 OrElse String.IsNullOrEmpty(m_aSignInfo(2)) Then
                            Throw New ApplicationException("SIGNINFO holds no operation id: " & m_aRows.GetValue(3, m_iLoop).ToString)
                        End If
                        m_objOtut = m_GetSignElect(m_CmdBat, m_aRows.GetValue(1, m_iLoop), m_aRows.GetValue(2, m_iLoop))

                        m_sPdfFile = Get_TempFileName(Path.GetTempPath, "mdte" & m_aRows.GetValue(0, m_iLoop).ToString, "pdf")
                        m_sStatus = ""
                        m_sDateSign = ""
                        m_objOtut.GetResult(m_sPdfFile, m_aSignInfo(2), m_sStatus, m_sDateSign)

                        If String.Compare(m_sStatus, "COMPLETED") = 0 AndAlso File.Exists(m_sPdfFile) Then
                            m_CmdBat.CommandText = "UPDATE MDTMASTER SET PDF = ?, ID_LAST_ACTION = 10, STATUS = 8 WHERE IDMANDAT = ?"
                            m_CmdBat.Execute(, New Object() {File.ReadAllBytes(m_sPdfFile), CLng(m_aRows.GetValue(0, m_iLoop))}, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            m_lngMdtCount += 1
                        End If
                    Catch Ex As Exception
                        p_strWarning = "[Mandat:" & m_aRows.GetValue(0, m_iLoop).ToString & "] " & Ex.Message & "$;$" & p_strWarning
                    Finally
                        If File.Exists(m_sPdfFile) Then
                            File.Delete(m_sPdfFile)
                        End If
                    End Try
                Next
            Else
                m_RcdSet.Close()
                m_RcdSet = Nothing
            End If

            m_CmdBat = Nothing
            m_CnxBat.Close()
            m_CnxBat = Nothing
            ImplGetSignPdfBatch = m_lngMdtCount
        Catch Ex As Exception
            Call FreeDbContext(m_RcdSet, m_CmdBat, m_CnxBat)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[61053]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                Call RaiseComException("[61053]" & Ex.Message)
            End If
        Finally
            m_sPdfFile = Nothing
            m_objOtut = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Client of the signature platform for a mandate, from the e-signature settings
    ''' (MDTESIGNELECT) of its entity: those of its ICS, else the default ones (IDICS NULL).
    ''' </summary>
    Private Function m_GetSignElect(ByRef p_oCmd As ADODB.Command, ByVal p_oVpName As Object, ByVal p_oIdIcs As Object) As Sage.Eb.Mandate.Sign.OpenTrust
        Dim oRs As ADODB.Recordset = Nothing
        Dim objOtut As New Sage.Eb.Mandate.Sign.OpenTrust

        Try
            p_oCmd.CommandText = "SELECT PSMCONNURL,WORKSPACE,CERTAUTHFILE,CERTAUTHPWD,CERTSIGNFILE,CERTSIGNPWD FROM MDTESIGNELECT WHERE VPNAME = ? AND (IDICS = ? OR IDICS IS NULL) ORDER BY IDICS DESC"
            oRs = p_oCmd.Execute(, New Object() {p_oVpName, p_oIdIcs})
            If oRs.EOF Then
                Throw New ApplicationException("IDS_MDTESIGNELECT_NOT_FOUND")
            End If
            objOtut.PSM_CONNECTOR_URL = GetValueFromDbToStr(oRs, "PSMCONNURL")
            objOtut.WORKSPACE = GetValueFromDbToStr(oRs, "WORKSPACE")
            objOtut.P12_AUTHENT_PATH = m_GetCertifFilePath(GetValueFromDbToStr(oRs, "CERTAUTHFILE"))
            objOtut.P12_AUTHENT_PWD = GetValueFromDbToStr(oRs, "CERTAUTHPWD")
            objOtut.P12_SIGN_PATH = m_GetCertifFilePath(GetValueFromDbToStr(oRs, "CERTSIGNFILE"))
            objOtut.P12_SIGN_PWD = GetValueFromDbToStr(oRs, "CERTSIGNPWD")
            oRs.Close()
            oRs = Nothing
            Return objOtut
        Finally
            If oRs IsNot Nothing Then
                FreeDbContext(oRs, Nothing, Nothing)
            End If
        End Try
    End Function
End Class
