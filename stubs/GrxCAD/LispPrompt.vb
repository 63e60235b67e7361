' Stand-in for the CAD's host part (GstarCAD): GrxCAD.exe <plug-in.dll> loads the plug-in as NETLOAD
' does, then reads AutoLISP calls from standard input, one a line, and prints each answer.

Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports GrxCAD.DatabaseServices
Imports GrxCAD.Runtime

''' <summary>
''' Loads the plug-in assembly named by the first argument, creates and initializes each concrete
''' IExtensionApplication, and maps each LispFunction's global name, case ignored, to its method. It
''' then answers each non-blank standard-input line until end of input. A function's declaring class
''' is created on its first call and that one instance is reused afterwards, so state persists
''' between lines. At end of input, Terminate runs on each created instance that implements
''' IExtensionApplication.
''' </summary>
Module LispPrompt

    ReadOnly functions As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    ReadOnly instances As New Dictionary(Of Type, Object)

    <STAThread>
    Function Main(args As String()) As Integer
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        For Each pluginType In Assembly.LoadFrom(args(0)).GetTypes()
            If GetType(IExtensionApplication).IsAssignableFrom(pluginType) AndAlso Not pluginType.IsAbstract Then
                instances(pluginType) = Activator.CreateInstance(pluginType)
                DirectCast(instances(pluginType), IExtensionApplication).Initialize()
            End If
            For Each method In pluginType.GetMethods()
                Dim lisp = method.GetCustomAttribute(Of LispFunctionAttribute)()
                If lisp IsNot Nothing Then functions(lisp.GlobalName) = method
            Next
        Next

        Dim line = Console.ReadLine()
        While line IsNot Nothing
            If line.Trim() <> "" Then Console.WriteLine(Evaluate(line))
            line = Console.ReadLine()
        End While

        For Each app In instances.Values.OfType(Of IExtensionApplication)()
            app.Terminate()
        Next
        Return 0
    End Function

    ''' <summary>Calls one (NAME arg ...) line on the session's instance of the function's class.</summary>
    Private Function Evaluate(line As String) As String
        Try
            Dim lispCall = Regex.Match(line, "^\s*\(\s*([^\s()""]+)(.*)\)\s*$")
            If Not lispCall.Success Then Throw New FormatException("malformed list on input")
            Dim name = lispCall.Groups(1).Value
            If Not functions.ContainsKey(name) Then Throw New MissingMethodException("no function definition: " & name)

            Dim values As New List(Of TypedValue)
            For Each token As Match In Regex.Matches(lispCall.Groups(2).Value, """((?:\\.|[^""\\])*)""|\S+")
                values.Add(Argument(token))
            Next

            Dim method = functions(name)
            If Not instances.ContainsKey(method.DeclaringType) Then instances(method.DeclaringType) = Activator.CreateInstance(method.DeclaringType)
            Return Print(method.Invoke(instances(method.DeclaringType), {New ResultBuffer(values.ToArray())}))
        Catch ex As TargetInvocationException
            Return "; error: " & ex.InnerException.Message
        Catch ex As Exception
            Return "; error: " & ex.Message
        End Try
    End Function

    ''' <summary>Types an argument as the CAD hands it over: string, short or long integer, or real.</summary>
    Private Function Argument(token As Match) As TypedValue
        If token.Groups(1).Success Then Return New TypedValue(5005, Regex.Replace(token.Groups(1).Value, "\\(.)", "$1"))
        Dim whole As Integer
        If Integer.TryParse(token.Value, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, whole) Then
            If whole >= Short.MinValue AndAlso whole <= Short.MaxValue Then Return New TypedValue(5003, CShort(whole))
            Return New TypedValue(5010, whole)
        End If
        Return New TypedValue(5001, Double.Parse(token.Value, NumberStyles.Float, CultureInfo.InvariantCulture))
    End Function

    Private Function Print(answer As Object) As String
        If TypeOf answer Is ResultBuffer Then
            Return "(" & String.Join(" ", DirectCast(answer, ResultBuffer).AsArray().Select(AddressOf PrintValue)) & ")"
        End If
        Return PrintValue(New TypedValue(5005, answer))
    End Function

    Private Function PrintValue(value As TypedValue) As String
        Select Case value.TypeCode
            Case 5001
                If TypeOf value.Value Is String Then Throw New InvalidCastException("a real handed back as text")
                Dim real = Convert.ToDouble(value.Value, CultureInfo.InvariantCulture)
                Dim text = real.ToString("R", CultureInfo.InvariantCulture)
                Return If(real = Math.Floor(real) AndAlso Math.Abs(real) < 1.0E+15, text & ".0", text)
            Case 5003, 5010
                Return Convert.ToInt64(value.Value, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
            Case Else
                Return """" & Convert.ToString(value.Value, CultureInfo.InvariantCulture).Replace("\", "\\").Replace("""", "\""") & """"
        End Select
    End Function

End Module
