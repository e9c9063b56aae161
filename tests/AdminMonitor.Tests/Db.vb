Imports System.Collections.Generic

''' <summary>
''' The classes as the example host creates them (by name, with the context the web front end sets),
''' and the rows they read: the example's sample rows and statements with parameters.
''' </summary>
Friend Module Db

    ''' <summary>
    ''' Each helper below opens its own connection with this string, and Create gives the same
    ''' string to the objects as both their DSN properties, so tests and code under test read one
    ''' database.
    ''' </summary>
    Public Const Dsn As String = "Provider=SQLOLEDB;Data Source=127.0.0.1;Initial Catalog=backend;User ID=backend;Password=backend"

    Public Function Create(ByVal p_strName As String, Optional ByVal p_strUser As String = "USER1", _
                           Optional ByVal p_strEntity As String = "ENT1", Optional ByVal p_blnAdmin As Boolean = True) As Object
        ' The object is late bound; the tests call its methods through Object without a
        ' compile-time type.
        Dim l_o As Object = AdminMonitorHost.Program.CreateObject(p_strName)
        Dim l_oContext As New Dictionary(Of String, Object) From {
            {"Dsn_Fi", Dsn}, {"Dsn_App", Dsn}, {"Dsn_FiType", 1S}, {"Entity_Name", p_strEntity}, {"User_Name", p_strUser},
            {"Administrating_Privilege", p_blnAdmin}, {"Duplicata_Name", "adminmonitor.tests"}, {"Computer_Name", "127.0.0.1"}}
        ' Only properties the created type exposes are set; a context key with no matching
        ' property is skipped without error.
        For Each l_kv In l_oContext
            Dim l_oProp As Reflection.PropertyInfo = l_o.GetType().GetProperty(l_kv.Key)
            If l_oProp IsNot Nothing Then l_oProp.SetValue(l_o, l_kv.Value)
        Next
        Return l_o
    End Function

    ''' <summary>
    ''' The pairs run name, value, name, value, and each pair is added in turn, so the tests can
    ''' build a form request such as the one the web front end posts.
    ''' </summary>
    Public Function Request(ByVal p_strPart As String, ByVal ParamArray p_aPairs() As String) As Object
        Dim l_o As Object = AdminMonitorHost.Program.CreateObject(p_strPart & ".REQUESTDATA")
        For i As Integer = 0 To p_aPairs.Length - 1 Step 2
            l_o.Add(p_aPairs(i), p_aPairs(i + 1))
        Next
        Return l_o
    End Function

    ' 001_ADMIN/example/sample.sql, with file 100 held in a temporary file
    Public Sub LoadSample()
        ' sample.sql is read from the folder of the test assembly, so it must be copied next to
        ' the built tests.
        Dim l_strDir As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Dim l_sb As New Text.StringBuilder
        For Each l_strLine As String In IO.File.ReadAllLines(IO.Path.Combine(l_strDir, "sample.sql"))
            ' Only lines starting with "--" at their first character are dropped as comments.
            If Not l_strLine.StartsWith("--") Then l_sb.AppendLine(l_strLine)
        Next
        ' Statements are split on a semicolon that ends a line, so a semicolon inside a line stays
        ' part of its statement.
        For Each l_strStmt As String In l_sb.ToString().Split(New String() {";" & Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            If l_strStmt.Trim().Length > 0 Then Exec(l_strStmt)
        Next
        ' File 100's stored name is pointed at a fresh temporary file holding "PAY-1", which W02
        ' then finds in column 2011 of the file list.
        Dim l_strFile As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(l_strFile, "PAY-1")
        Exec("UPDATE TRF_FIC SET NOMFICDEP=? WHERE ID_FIC=100", l_strFile)
    End Sub

    Public Function Rows(ByVal p_strSql As String, ByVal ParamArray p_aValues() As Object) As Array
        ' -1 leaves the execute options unspecified, so the statement may return rows.
        Return Run(p_strSql, p_aValues, -1)
    End Function

    ' The first column of each row, as text
    Public Function Values(ByVal p_strSql As String, ByVal ParamArray p_aValues() As Object) As String()
        Dim l_a As Array = Rows(p_strSql, p_aValues)
        Dim l_lst As New List(Of String)
        If l_a IsNot Nothing Then
            ' ADO GetRows returns fields in the first dimension and rows in the second, so this
            ' walks the rows and takes field 0 of each.
            For i As Integer = 0 To l_a.GetLength(1) - 1
                l_lst.Add(l_a.GetValue(0, i).ToString().Trim())
            Next
        End If
        Return l_lst.ToArray()
    End Function

    Public Sub Exec(ByVal p_strSql As String, ByVal ParamArray p_aValues() As Object)
        ' adExecuteNoRecords tells ADO the statement returns no rows, and Run's Nothing check then
        ' covers the missing recordset.
        Run(p_strSql, p_aValues, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
    End Sub

    Private Function Run(ByVal p_strSql As String, ByVal p_aValues() As Object, ByVal p_iOptions As Integer) As Array
        Dim l_oConn As New ADODB.Connection
        l_oConn.Open(Dsn)
        Try
            Dim l_oCmd As New ADODB.Command
            l_oCmd.ActiveConnection = l_oConn
            l_oCmd.CommandText = p_strSql
            ' Parameters are bound in order to the "?" marks of the statement, with only their
            ' values given.
            For Each l_oValue As Object In p_aValues
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("", , , , l_oValue))
            Next
            Dim l_oRs As ADODB.Recordset = l_oCmd.Execute(, , p_iOptions)
            ' An empty result gives Nothing, which Values turns into an empty array and Scalar
            ' into Nothing.
            If l_oRs Is Nothing OrElse l_oRs.EOF Then Return Nothing
            Return l_oRs.GetRows()
        Finally
            ' The connection is closed even when the statement throws, so a failing test leaves no
            ' open connection behind.
            l_oConn.Close()
        End Try
    End Function

    Public Function Scalar(ByVal p_strSql As String, ByVal ParamArray p_aValues() As Object) As Object
        Dim l_a As Array = Rows(p_strSql, p_aValues)
        ' Field 0 of row 0, the first column of the first row.
        Return If(l_a Is Nothing, Nothing, l_a.GetValue(0, 0))
    End Function

    ' The message of what p_fnCall throws
    Public Function Fails(ByVal p_fnCall As Action) As String
        ' Any exception type passes; the test then checks only the start or part of its message.
        Return Assert.ThrowsAny(Of Exception)(p_fnCall).Message
    End Function

End Module
