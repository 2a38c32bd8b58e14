' Holds shared helpers for queued actions: it calls a named method on the current instance with
' the request appended, and it turns placeholder tokens in a string into values. ParseString finds
' each token, ParseValue resolves it from the request, a literal or GetFunctionValue, and
' CastValue converts the substituted text to Double or Date. GetScript builds Visual Basic source
' text for a single function, and GetCustomParam reads "key§value" entries. Event handler delegate
' declarations for asynchronous call completions follow the class.
Imports DrakeGen
Imports  Newtonsoft.Json

Partial Public MustInherit Class QueueFunctionTpl
    'Custom function invoker. Adds the Request class as a function parameter
    Public Function CallFunction(ByRef Request As TorreZo.ActionsData.RequestData, FunctionName As String, Arguments As List(Of Object)) As Integer
        ' Request is added to the caller's own list, so any method invoked by name must take the
        ' request as its last parameter.
        If Arguments Is Nothing Then Arguments = New List(Of Object)
        Arguments.Add(Request)
        Try
            ' The late-bound call's result is converted to Integer. Any exception, such as a
            ' missing method, a wrong argument count or an error inside the method, puts its
            ' message in Info.ExecutionResponse and gives -1.
            Return CallByName(Me, FunctionName, CallType.Method, Arguments.ToArray)
        Catch ex As Exception
            Request.Info.ExecutionResponse = ex.Message
            Return -1
        End Try
    End Function
    'Gets the functions values starting with "@"
    Protected Shared Function GetFunctionValue(Request As TorreZo.ActionsData.RequestData, ParameterName As String) As String
        ' Names are matched case-insensitively, and any unknown name gives an empty string.
        Select Case ParameterName.ToUpper
            Case "NOW"
                Return Now.ToString("yyyy-MM-dd HH:mm:ss")
            Case "TODAY"
                Return Now.ToString("yyyy-MM-dd")
        End Select
        Return ""
    End Function
    Protected Shared Function CastValue(Value As String, vType As String)
        ' A type other than DOUBLE or DATETIME returns Value unchanged.
        Select Case vType.ToUpper
            Case "DOUBLE"
                If Value Is GetType(Double) OrElse Value Is GetType(Integer) OrElse Value Is GetType(Decimal) Then Return CDbl(Value)
                If String.IsNullOrEmpty(Value.ToString) Then Return 0
                ' Commas become dots before an invariant parse, so "3,5" gives 3.5.
                Return Double.Parse(Value.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
            Case "DATETIME"
                If Value Is GetType(Date) Then Return Value
                Dim Fmt = "yyyy-MM-dd HH:mm:ss"
                Dim outDt As Date
                ' If none of the three exact formats matches, the value is rebuilt below.
                If Date.TryParseExact(Value, {Fmt, "dd/MM/yyyy HH:mm:ss", "yyyy-MM-ddTHH:mm:ssZ"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, outDt) Then Return outDt
                If String.IsNullOrEmpty(Value.ToString) Then Return Nothing
                Dim outVal As String = ""
                ' The date part is split on "-" or "/". The four-character piece becomes the year,
                ' the middle piece the month, and the first two-character piece of the outer two
                ' the day. The time is appended, or midnight when there is none. The final
                ' ParseExact needs two-digit months and seconds, or it throws.
                Dim sExpl As String() = Value.ToString.Split({" ", "T"}, StringSplitOptions.RemoveEmptyEntries)
                Dim dExpl As String() = sExpl(0).Split({"-", "/"}, StringSplitOptions.RemoveEmptyEntries)
                outVal &= dExpl.Where(Function(s) s.Length = 4).FirstOrDefault & "-"
                outVal &= dExpl(1) & "-"
                outVal &= {dExpl(0), dExpl(2)}.Where(Function(s) s.Length = 2).FirstOrDefault & " "
                If sExpl.Length > 1 Then
                    outVal &= sExpl(1)
                Else
                    outVal &= "00:00:00"
                End If
                Return Date.ParseExact(outVal, Fmt, Globalization.CultureInfo.InvariantCulture)
        End Select
        Return Value
    End Function
    'Resolves parameter fields (started with {P:}) and values (started with {V:})
    Protected Shared Function ParseString(MyString As String, request As TorreZo.ActionsData.RequestData, FieldType As String)
        ' Tokens look like {P:Name}, with word characters after the colon.
        Dim Matches = System.Text.RegularExpressions.Regex.Matches(MyString, "{[P,W,V,F]:\w+}")
        For Each M As System.Text.RegularExpressions.Match In Matches
            Dim OutValue As Object = ParseValue(M.Value, request)
            ' Numbers are written with a dot as the decimal point. Dates are written as
            ' dd/MM/yyyy, which the DATETIME fallback reads back with a midnight time.
            If OutValue.GetType Is GetType(Double) Then
                MyString = MyString.Replace(M.Value, CDbl(OutValue).ToString(Globalization.CultureInfo.InvariantCulture))
            ElseIf OutValue.GetType Is GetType(Decimal) Then
                MyString = MyString.Replace(M.Value, CDec(OutValue).ToString(Globalization.CultureInfo.InvariantCulture))
            ElseIf OutValue.GetType Is GetType(Date) Then
                MyString = MyString.Replace(M.Value, CDate(OutValue).ToString("dd/MM/yyyy"))
            Else
                MyString = MyString.Replace(M.Value, OutValue)
            End If
        Next
        ' The whole substituted string, not each token, is cast to FieldType.
        Return CastValue(MyString, FieldType)
    End Function
    Protected Shared Function ParseValue(value As String, request As TorreZo.ActionsData.RequestData)
        Dim Result As Object = Nothing
        ' Braces are removed and the text is split on the colon. Text with no colon is returned as
        ' it is.
        Dim ValueParts As String() = value.Replace("{", "").Replace("}", "").Split(":")
        If ValueParts.Length = 1 Then Return ValueParts(0)
        Select Case ValueParts(0).ToUpper
            Case "V" 'Return string Value
                Result = ValueParts(1)
            Case "W" 'Parameter from ActionParams
                Result = request.Parameters.ActionParam(ValueParts(1))
            Case "P" 'Parameter search by name
                Result = GetCurrentProcessParameter(request, ValueParts(1))
            Case "F" 'Function call
                Result = GetFunctionValue(request, ValueParts(1))
            Case Else
                Result = ValueParts(1)
        End Select
        ' Only numbers that don't start with "0" become Double. "007" stays a string and keeps its
        ' zeros, and "0.5" also stays a string.
        If IsNumeric(Result) AndAlso Not Result.ToString.StartsWith("0") Then Return CDbl(Result)
        If Result Is GetType(Date) Then Return CDate(Result).ToString("yyyy-MM-dd HH:mm:ss")
        Return Result
    End Function
    'Prepare the compilation unit for a dynamically generated function
    Protected Shared Function GetScript(fncName As String, args As String(), code As String, id As String)
        ' The code is wrapped in a shared Boolean function inside namespace NmspTemp{id} and class
        ' Cls{id}. Untyped arguments become Object, so {"x", "y As Integer"} gives "x As Object,y
        ' As Integer".
        Dim sScript As String = ""
        sScript = "Imports System" & Environment.NewLine
        sScript &= "Imports System.Collections.Generic" & Environment.NewLine
        sScript &= "Imports System.Linq" & Environment.NewLine
        sScript &= "Imports System.Data" & Environment.NewLine
        sScript &= "Namespace NmspTemp" & id & Environment.NewLine
        sScript &= "Public Class Cls" & id & Environment.NewLine
        Dim fargs = args.Select(Function(a) IIf(a.ToLower.Contains(" as "), a, a & " As Object")).ToList
        sScript &= "Public Shared Function " & fncName & "(" & String.Join(",", fargs) & ") As Boolean" & Environment.NewLine
        sScript &= code & Environment.NewLine
        sScript &= "End Function" & Environment.NewLine
        sScript &= "End Class" & Environment.NewLine
        sScript &= "End Namespace"
        Return sScript
    End Function
    'Gets a parameter in a dictionary of data
    Protected Shared Function GetCustomParam(Obj As Dictionary(Of String, String), Key As String) As String
        ' Dictionary keys are ignored. The first value whose text before "§" equals Key gives the
        ' text after it, and no match gives an empty string.
        Dim OutVal = Obj.Where(Function(x) x.Value.Split("§")(0) = Key).Select(Function(x) x.Value.Split("§")(1)).FirstOrDefault
        If OutVal Is Nothing Then OutVal = ""
        Return OutVal
    End Function
End Class

''' <summary>
''' Delegates in the (sender, e) event shape, each paired with its own completed-event argument
''' type.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("wsdl", "4.6.1055.0")>
Public Delegate Sub GetElencoCampiCompletedEventHandler(sender As Object, e As GetElencoCampiCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCode("wsdl", "4.6.1055.0")>
Public Delegate Sub GetWDataSetCompletedEventHandler(sender As Object, e As GetWDataSetCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCode("wsdl", "4.6.1055.0")>
Public Delegate Sub GetWDataTableCompletedEventHandler(sender As Object, e As GetWDataTableCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCode("wsdl", "4.6.1055.0")>
Public Delegate Sub WExecuteImageCommandCompletedEventHandler(sender As Object, e As WExecuteImageCommandCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCode("wsdl", "4.6.1055.0")>
Public Delegate Sub WExecuteSQLCommandCompletedEventHandler(sender As Object, e As WExecuteSQLCommandCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCode("wsdl", "4.6.1055.0")>
Public Delegate Sub WQueryScalarCompletedEventHandler(sender As Object, e As WQueryScalarCompletedEventArgs)
