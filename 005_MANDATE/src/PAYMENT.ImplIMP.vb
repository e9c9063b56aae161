Imports System.Collections
Imports System.IO

Namespace Global.PAYMENT

    ''' <summary>
    ''' The payment module's import of debtors ("tiers", table BENEF), as the mandate import
    ''' (ImplMDTE.m_RecordMandat) uses it: one debtor per imported mandate, created or updated
    ''' from the mandate's values according to the user's rights.
    ''' </summary>
    Public Class ImplIMP
        Inherits Global.MANDATE.BASE

        ''' <summary>
        ''' Options read only by RecordBenef; each is compared with 1 (the update mode also with 2),
        ''' so any other value acts as off.
        ''' </summary>
        Private m_iDeductBic As Short
        ''' <summary>
        ''' The default 3 matches neither update branch, so until SetUpdateBenefFromMdtheque is
        ''' called an existing debtor is reused without being changed.
        ''' </summary>
        Private m_iUpdateBenef As Short = 3
        ''' <summary>
        ''' The default 3 is not 1, so until SetCreateBenefFromMdtheque sets 1, a debtor that does
        ''' not exist leaves RecordBenef unsuccessful.
        ''' </summary>
        Private m_iCreateBenef As Short = 3
        Private m_iCreateBenefValid As Short

        ''' <summary>1: a missing BIC is deduced from the IBAN.</summary>
        Public WriteOnly Property SetDeductBic() As Short
            Set(ByVal Value As Short)
                m_iDeductBic = Value
            End Set
        End Property

        ''' <summary>1: an existing debtor is updated, 2: only its bank details, other: not at all.</summary>
        Public WriteOnly Property SetUpdateBenefFromMdtheque() As Short
            Set(ByVal Value As Short)
                m_iUpdateBenef = Value
            End Set
        End Property

        ''' <summary>1: a debtor that does not exist is created; otherwise the mandate is rejected.</summary>
        Public WriteOnly Property SetCreateBenefFromMdtheque() As Short
            Set(ByVal Value As Short)
                m_iCreateBenef = Value
            End Set
        End Property

        ''' <summary>1: a created debtor is valid at once (VALIDTIERS = 1).</summary>
        Public WriteOnly Property SetCreateBenefValidFromMdtheque() As Short
            Set(ByVal Value As Short)
                m_iCreateBenefValid = Value
            End Set
        End Property

        '------------------------------------------------------------------------------------------
        ' Procedure : RecordBenef
        ' Purpose   : Crée ou met à jour le tiers débiteur (BENEF_NAME) du mandat importé.
        '             p_blnSuccess est faux quand le tiers ne peut être ni créé ni repris (code
        '             vide, compte vide, création non permise); l'appelant rejette alors le mandat.
        '             Le compte arrive en IBAN (pays, clé, compte), il n'y a rien à convertir
        '             (p_iConvIBAN).
        '             p_lCodeDebtorExist, p_nBenefIdExist et p_nDebtorIdExist valent 1 quand le
        '             tiers existait.
        '------------------------------------------------------------------------------------------
        Public Sub RecordBenef(ByRef p_oCmd As ADODB.Command,
                               ByRef p_hwdRptRejectFile As StreamWriter,
                               ByRef p_blnSuccess As Boolean,
                               ByVal p_intI As Integer,
                               ByVal p_iConvIBAN As Integer,
                               ByRef p_oHashValue As Hashtable,
                               ByRef p_oHashType As Hashtable,
                               ByRef p_lBenefId As Integer,
                               ByRef p_lCodeDebtorExist As Integer,
                               ByRef p_nBenefIdExist As Integer,
                               ByRef p_nDebtorIdExist As Integer,
                               ByRef p_nAddrIdExist As Integer,
                               ByRef p_nSequence As Integer)
            ' Declared before the Try so that the Catch block can pass it to FreeDbContext when
            ' the count query fails.
            Dim oRs As ADODB.Recordset = Nothing
            Dim strName As String
            Dim strBic As String
            Dim blnExist As Boolean

            ' Every output is reset first so that each early exit reports failure and no existing
            ' debtor; p_nAddrIdExist is only ever set to 0 here, and p_nSequence just echoes
            ' p_intI.
            p_blnSuccess = False
            p_lBenefId = 0
            p_lCodeDebtorExist = 0
            p_nBenefIdExist = 0
            p_nDebtorIdExist = 0
            p_nAddrIdExist = 0
            p_nSequence = p_intI
            Try
                ' A missing or empty name or account leaves p_blnSuccess False, which the caller
                ' turns into a rejection of the mandate.
                strName = m_Value(p_oHashValue, "BENEF_NAME")
                If String.IsNullOrEmpty(strName) OrElse String.IsNullOrEmpty(m_Value(p_oHashValue, "BENEF_RIB")) Then
                    Exit Sub
                End If

                strBic = m_Value(p_oHashValue, "BENEF_BIC_CODE")
                ' The deduced BIC is also written back into p_oHashValue, so code that reads the
                ' hashtable after this call sees the BIC that was stored.
                If m_iDeductBic = 1 AndAlso String.IsNullOrEmpty(strBic) Then
                    strBic = DeduireBic(Dsn_Fi, m_Value(p_oHashValue, "BENEF_BANK_COUNTRY"), m_Value(p_oHashValue, "BENEF_RIB"), p_oCmd)
                    p_oHashValue("BENEF_BIC_CODE") = strBic
                End If

                ' The ? markers take the array values in order, here entity then debtor name; a
                ' count above 0 means the debtor already exists in this entity.
                p_oCmd.CommandText = "SELECT COUNT(*) AS NB FROM BENEF WHERE VPNAME = ? AND BENEF_NAME = ?"
                oRs = p_oCmd.Execute(, New Object() {Entity_Name, strName})
                blnExist = CInt(oRs.Fields("NB").Value) > 0
                oRs.Close()
                oRs = Nothing

                ' An existing debtor counts as a success whatever the update mode, e.g. with the
                ' default mode 3 nothing is written but the mandate still goes through.
                If blnExist Then
                    p_lCodeDebtorExist = 1
                    p_nBenefIdExist = 1
                    p_nDebtorIdExist = 1
                    If m_iUpdateBenef = 1 Then
                        ' Mode 1 replaces address and bank fields from the mandate and stamps
                        ' STATUS_ACTION 2 and the user; BENEF_EMAIL, which the insert fills, is
                        ' not part of this update.
                        p_oCmd.CommandText = "UPDATE BENEF SET BENEF_LABEL = ?, BENEF_ADDRESS = ?, BENEF_POST_CODE = ?, BENEF_TOWN = ?, BENEF_COUNTRY = ?, BENEF_BANK_COUNTRY = ?, BENEF_BIC_CODE = ?, BENEF_RIB = ?, BENEF_RIB_TYPE = 1, STATUS_ACTION = 2, STATUS_VUNAME = ?, STATUS_FULLVUNAME = ? WHERE VPNAME = ? AND BENEF_NAME = ?"
                        p_oCmd.Execute(, New Object() {m_Value(p_oHashValue, "BENEF_LABEL"), m_Value(p_oHashValue, "BENEF_ADDRESS"), m_Value(p_oHashValue, "BENEF_POST_CODE"),
                                                       m_Value(p_oHashValue, "BENEF_TOWN"), m_Value(p_oHashValue, "BENEF_COUNTRY"), m_Value(p_oHashValue, "BENEF_BANK_COUNTRY"),
                                                       strBic, m_Value(p_oHashValue, "BENEF_RIB"), User_Name, FullUser_Name, Entity_Name, strName}, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    ElseIf m_iUpdateBenef = 2 Then
                        ' Mode 2 rewrites only bank country, BIC and account, with the same status
                        ' and user stamp as mode 1.
                        p_oCmd.CommandText = "UPDATE BENEF SET BENEF_BANK_COUNTRY = ?, BENEF_BIC_CODE = ?, BENEF_RIB = ?, BENEF_RIB_TYPE = 1, STATUS_ACTION = 2, STATUS_VUNAME = ?, STATUS_FULLVUNAME = ? WHERE VPNAME = ? AND BENEF_NAME = ?"
                        p_oCmd.Execute(, New Object() {m_Value(p_oHashValue, "BENEF_BANK_COUNTRY"), strBic, m_Value(p_oHashValue, "BENEF_RIB"),
                                                       User_Name, FullUser_Name, Entity_Name, strName}, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                    p_blnSuccess = True
                ElseIf m_iCreateBenef = 1 Then
                    ' Reached only when the debtor is missing and creation is allowed; the row
                    ' gets TYPE 2, STATUS_ACTION 1 and VALIDTIERS 1 or 0 from
                    ' SetCreateBenefValidFromMdtheque. When creation is not allowed, p_blnSuccess
                    ' stays False.
                    p_oCmd.CommandText = "INSERT INTO BENEF (VPNAME, BENEF_NAME, BENEF_LABEL, BENEF_ADDRESS, BENEF_POST_CODE, BENEF_TOWN, BENEF_COUNTRY, BENEF_EMAIL, BENEF_BANK_COUNTRY, BENEF_BIC_CODE, BENEF_RIB_TYPE, BENEF_RIB, TYPE, VALIDTIERS, STATUS_ACTION, STATUS_VUNAME, STATUS_FULLVUNAME) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 1, ?, 2, ?, 1, ?, ?)"
                    p_oCmd.Execute(, New Object() {Entity_Name, strName, m_Value(p_oHashValue, "BENEF_LABEL"), m_Value(p_oHashValue, "BENEF_ADDRESS"),
                                                   m_Value(p_oHashValue, "BENEF_POST_CODE"), m_Value(p_oHashValue, "BENEF_TOWN"), m_Value(p_oHashValue, "BENEF_COUNTRY"),
                                                   m_Value(p_oHashValue, "BENEF_EMAIL"), m_Value(p_oHashValue, "BENEF_BANK_COUNTRY"), strBic, m_Value(p_oHashValue, "BENEF_RIB"),
                                                   If(m_iCreateBenefValid = 1, 1, 0), User_Name, FullUser_Name}, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    p_blnSuccess = True
                End If
            Catch exp As Exception
                ' Only the recordset is released here, since the command and its connection come
                ' from the caller; the error goes back as a COM exception tagged [62001].
                FreeDbContext(oRs, Nothing, Nothing)
                If WriteStackTrace = False Then
                    WriteStackTrace = True
                    RaiseComException("[62001]" & exp.Message & "<!--" & exp.StackTrace & "-->")
                Else
                    RaiseComException("[62001]" & exp.Message)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' A missing key or a Nothing value becomes an empty string, so the emptiness checks and
        ''' the SQL parameter arrays above never receive Nothing.
        ''' </summary>
        Private Shared Function m_Value(ByRef p_oHashValue As Hashtable, ByVal p_strKey As String) As String
            Return If(p_oHashValue(p_strKey) Is Nothing, "", p_oHashValue(p_strKey).ToString)
        End Function
    End Class

End Namespace
