Imports System.Text

''' <summary>
''' What the WEBMONITOR classes read from BASE beyond 005's file: the tenant and machine of the
''' transfer server (the host sets them as 011 does on its COM calls), the user's language and the
''' display models of the monitored-file list.
''' </summary>
Partial Public Class BASE

    Private m_strDuplicataName As String = Nothing
    Private m_strComputerName As String = Nothing
    Private m_iNumLang As Short = 0

    'Tenant (duplicata) of the transfer server
    Public Property Duplicata_Name() As String
        Get
            Return m_strDuplicataName
        End Get
        Set(ByVal Value As String)
            m_strDuplicataName = Value
        End Set
    End Property

    'Machine of the transfer server
    Public Property Computer_Name() As String
        Get
            Return m_strComputerName
        End Get
        Set(ByVal Value As String)
            m_strComputerName = Value
        End Set
    End Property

    'Language of the user, from 0 (the tables number their languages from 1)
    Public Property Num_Lang() As Short
        Get
            Return m_iNumLang
        End Get
        Set(ByVal Value As Short)
            m_iNumLang = Value
        End Set
    End Property

    '---------------------------------------------------------------------------------
    ' Display model p_strIdModel (WMDISPMODEL, its columns in WMDISPFIELD by ORDRE):
    ' one <item i="code"/> a column, column name -> code in p_objField and the
    ' WMFILE columns in p_strField
    '---------------------------------------------------------------------------------
    Public Sub FormatField(ByRef p_oCmd As ADODB.Command, ByVal p_strIdModel As String, ByRef p_objField As Hashtable, _
                           ByRef p_strField As StringBuilder, ByRef p_strXml As StringBuilder)

        Dim l_oCmd As New ADODB.Command
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_strName As String
        Dim l_strId As String

        InitCommand(l_oCmd, True)
        l_oCmd.ActiveConnection = p_oCmd.ActiveConnection
        l_oCmd.CommandText = "SELECT WMDISPFIELD.FIELDNAME, WMDISPFIELD.FIELDID FROM WMDISPMODEL, WMDISPFIELD WHERE WMDISPMODEL.IDMODEL = ? AND WMDISPFIELD.IDMODEL = WMDISPMODEL.IDMODEL ORDER BY WMDISPFIELD.ORDRE"
        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDMODEL", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, CInt(p_strIdModel)))
        l_oRs = l_oCmd.Execute()

        While Not l_oRs.EOF
            l_strName = l_oRs.Fields("FIELDNAME").Value.ToString().Trim()
            l_strId = l_oRs.Fields("FIELDID").Value.ToString().Trim()

            p_strXml.Append("<item i=""")
            p_strXml.Append(l_strId)
            p_strXml.Append("""/>")

            p_objField.Add(l_strName, l_strId)

            If p_strField.Length > 0 Then p_strField.Append(",")
            p_strField.Append("WMFILE.")
            p_strField.Append(l_strName)

            l_oRs.MoveNext()
        End While

        l_oRs.Close()
        l_oRs = Nothing
        l_oCmd = Nothing

    End Sub

End Class
