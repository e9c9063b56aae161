Imports System.Collections.Generic
Imports System.Configuration
Imports System.IO
Imports System.Reflection

''' <summary>
''' The host's part: creates MANDATE.MANDATE by its ProgId, sets its context from the settings
''' (App.config) and /Name=value arguments, and calls the method named on the command line:
'''   MandateHost [/Name=value ...] Accessor.Method [argument ...] [KEY=value ...]
''' Accessor is ICS, MDT, USR, THIRDPARTY or PARAMETERS. Plain arguments fill the method's
''' parameters in order (left-out optional ones keep their defaults); KEY=value arguments go into
''' the REQUESTDATA handed as the method's request parameter, when the method takes one. Prints what the method returns
''' (bytes are written to the file named by /Out=), then its ByRef outputs.
''' With no call on the command line, the calls come from standard input, one a line in the same
''' words (split at spaces, "" an empty word), all in this one process, as in the long-running host
''' the components were made for (a selection one call encrypts can be handed to the next).
''' </summary>
Module Program

    Function Main(ByVal p_aArgs() As String) As Integer
        If Array.Exists(p_aArgs, Function(a) Not (a.StartsWith("/") AndAlso a.IndexOf("="c) > 0)) Then Return Run(p_aArgs)
        Dim l_iResult As Integer = 0
        Dim l_strLine As String = Console.ReadLine()
        Do While l_strLine IsNot Nothing
            Dim l_lstWords As New List(Of String)(p_aArgs)
            For Each l_strWord As String In l_strLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                l_lstWords.Add(If(l_strWord = """""", "", l_strWord))
            Next
            If l_lstWords.Count > p_aArgs.Length Then l_iResult = Math.Max(l_iResult, Run(l_lstWords.ToArray()))
            Console.Out.Flush()
            l_strLine = Console.ReadLine()
        Loop
        Return l_iResult
    End Function

    Function Run(ByVal p_aArgs() As String) As Integer
        Dim l_oContext As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim l_strCall As String = Nothing
        Dim l_lstArgs As New List(Of String)
        Dim l_lstPlain As New List(Of String)
        Dim l_oRequest As Object = CreateObject("MANDATE.REQUESTDATA")

        For Each l_strKey As String In ConfigurationManager.AppSettings.AllKeys
            l_oContext(l_strKey) = ConfigurationManager.AppSettings(l_strKey)
        Next
        For Each l_strArg As String In p_aArgs
            Dim l_iEq As Integer = l_strArg.IndexOf("="c)
            If l_strCall Is Nothing AndAlso l_strArg.StartsWith("/") AndAlso l_iEq > 0 Then
                l_oContext(l_strArg.Substring(1, l_iEq - 1)) = l_strArg.Substring(l_iEq + 1)
            ElseIf l_strCall Is Nothing Then
                l_strCall = l_strArg
            Else
                l_lstArgs.Add(l_strArg)
            End If
        Next
        ' A relative install path is taken from the program's folder.
        If l_oContext.ContainsKey("InstallPath") AndAlso l_oContext("InstallPath") <> "" AndAlso Not Path.IsPathRooted(l_oContext("InstallPath")) Then
            l_oContext("InstallPath") = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, l_oContext("InstallPath"))) & Path.DirectorySeparatorChar
        End If
        If l_strCall Is Nothing OrElse l_strCall.IndexOf("."c) < 0 Then
            Console.Error.WriteLine("usage: MandateHost [/Name=value ...] Accessor.Method [argument ...] [KEY=value ...]")
            Return 2
        End If

        Try
            Dim l_oMandate As Object = CreateObject("MANDATE.MANDATE")
            For Each l_kv In l_oContext
                Dim l_oProp As PropertyInfo = l_oMandate.GetType().GetProperty(l_kv.Key)
                If l_oProp IsNot Nothing Then l_oProp.SetValue(l_oMandate, Convert.ChangeType(l_kv.Value, l_oProp.PropertyType))
            Next

            Dim l_aCall() As String = l_strCall.Split("."c)
            Dim l_oTarget As Object = CallByName(l_oMandate, l_aCall(0), CallType.Method)
            Dim l_oMethod As MethodInfo = l_oTarget.GetType().GetMethod(l_aCall(1))
            If l_oMethod Is Nothing Then Throw New MissingMethodException(l_oTarget.GetType().Name, l_aCall(1))

            Dim l_aParams() As ParameterInfo = l_oMethod.GetParameters()
            Dim l_blnRequest As Boolean = Array.Exists(l_aParams, Function(p) p.ParameterType.Name.TrimEnd("&"c) = "Object")
            For Each l_strArg As String In l_lstArgs
                Dim l_iEq As Integer = l_strArg.IndexOf("="c)
                If l_blnRequest AndAlso l_iEq > 0 AndAlso System.Text.RegularExpressions.Regex.IsMatch(l_strArg.Substring(0, l_iEq), "^[A-Za-z0-9_/]+$") Then
                    l_oRequest(l_strArg.Substring(0, l_iEq)) = l_strArg.Substring(l_iEq + 1)
                Else
                    l_lstPlain.Add(l_strArg)
                End If
            Next
            Dim l_aValues(l_aParams.Length - 1) As Object
            Dim l_iPlain As Integer = 0
            For i As Integer = 0 To l_aParams.Length - 1
                Dim l_oType As Type = l_aParams(i).ParameterType
                If l_oType.IsByRef Then l_oType = l_oType.GetElementType()
                If l_oType Is GetType(Object) Then
                    l_aValues(i) = l_oRequest
                ElseIf l_iPlain < l_lstPlain.Count Then
                    l_aValues(i) = Convert.ChangeType(l_lstPlain(l_iPlain), l_oType)
                    l_iPlain += 1
                ElseIf l_aParams(i).IsOptional Then
                    l_aValues(i) = l_aParams(i).DefaultValue
                ElseIf l_oType.IsValueType Then
                    l_aValues(i) = Activator.CreateInstance(l_oType)
                End If
            Next

            Dim l_oResult As Object = l_oMethod.Invoke(l_oTarget, l_aValues)
            If TypeOf l_oResult Is Byte() Then
                Dim l_strOut As String = If(l_oContext.ContainsKey("Out"), l_oContext("Out"), "out.bin")
                File.WriteAllBytes(l_strOut, DirectCast(l_oResult, Byte()))
                Console.WriteLine(l_strOut & ": " & DirectCast(l_oResult, Byte()).Length & " bytes")
            ElseIf l_oResult IsNot Nothing Then
                Console.WriteLine(l_oResult)
            End If
            For i As Integer = 0 To l_aParams.Length - 1
                If l_aParams(i).ParameterType.IsByRef AndAlso Not TypeOf l_aValues(i) Is MANDATE.REQUESTDATA Then
                    Console.WriteLine(l_aParams(i).Name & "=" & Convert.ToString(l_aValues(i)))
                End If
            Next
            Return 0
        Catch l_oEx As Exception
            Dim l_oErr As Exception = If(TypeOf l_oEx Is TargetInvocationException AndAlso l_oEx.InnerException IsNot Nothing, l_oEx.InnerException, l_oEx)
            Console.Error.WriteLine("error: " & l_oErr.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' There is no COM here: makes the class of the loaded program whose ProgId attribute or full
    ''' name is p_strProgId.
    ''' </summary>
    Function CreateObject(ByVal p_strProgId As String) As Object
        Dim l_lstAssemblies As New List(Of Assembly)(AppDomain.CurrentDomain.GetAssemblies())
        l_lstAssemblies.Add(GetType(MANDATE.MANDATE).Assembly)
        For Each l_oAssembly As Assembly In l_lstAssemblies
            Dim l_aTypes() As Type
            Try
                l_aTypes = l_oAssembly.GetTypes()
            Catch l_oEx As ReflectionTypeLoadException
                Continue For
            End Try
            For Each l_oType As Type In l_aTypes
                Dim l_oProgId = l_oType.GetCustomAttribute(Of System.Runtime.InteropServices.ProgIdAttribute)()
                If (l_oProgId IsNot Nothing AndAlso String.Equals(l_oProgId.Value, p_strProgId, StringComparison.OrdinalIgnoreCase)) _
                    OrElse String.Equals(l_oType.FullName, p_strProgId, StringComparison.OrdinalIgnoreCase) Then
                    Return Activator.CreateInstance(l_oType)
                End If
            Next
        Next
        Throw New TypeLoadException("No class has the ProgId " & p_strProgId)
    End Function

End Module
