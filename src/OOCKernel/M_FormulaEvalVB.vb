Imports Microsoft.ClearScript.Windows
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace OOCKernel

    ''' <summary>
    ''' Holds one shared VBScript engine that exposes an ISHVBExtender instance under the name
    ''' "VBX". Formulas are rewritten so that "VBX_" functions run in .NET, while the rest is
    ''' evaluated as VBScript.
    ''' </summary>
    Public Module M_FormulaEvalVB

        ''' <summary>
        ''' Both fields are created on the first call of OOCFormulaEval. ISHVBExtender methods read
        ''' pVBScriptEngine directly, so they only work after that call has set it up.
        ''' </summary>
        Private pVBScriptEngine As VBScriptEngine = Nothing
        Private pVBExtender As ISHVBExtender = Nothing

        'OOC-Formel-Auswertung mit VBScript (PUBLIC-Wrapping)
        Public Function OOCFormulaEval(ByVal FormulaStr As String) As String
            'OOC-Überladung:
            Dim retFormulaStr As String = ""

            ' Null, empty or whitespace-only input returns "" without creating either object.
            If Not String.IsNullOrWhiteSpace(FormulaStr) Then

                'Support für "iif"-Funktion

                'MS83 00848 2020-06-26
                If pVBExtender Is Nothing Then
                    ' The extender must exist before the engine, because the new engine registers
                    ' it as host object "VBX" right after it is created.
                    pVBExtender = New ISHVBExtender
                End If

                If pVBScriptEngine Is Nothing Then
                    pVBScriptEngine = New VBScriptEngine()
                    pVBScriptEngine.AddHostObject("VBX", pVBExtender)
                End If

                ' All evaluation goes through evalVBExtenderFunctions, including plain VBScript
                ' without any "VBX_" call.
                retFormulaStr = pVBExtender.evalVBExtenderFunctions(FormulaStr)

            End If

            Return retFormulaStr

        End Function

        ''' <summary>
        ''' Script calls its public "VBX_" functions as VBX.VBX_name(...). Most of them return
        ''' results wrapped in double quotes, so the results can be pasted back into formula text as
        ''' string literals.
        ''' </summary>
        Public Class ISHVBExtender

            Private Const VBExtenderFunctionPrefix As String = "VBX_"

            Public Function VBX_iif(ByVal Expression As Object, ByVal TrueVal As Object, ByVal FalseVal As Object) As Object
                ' The condition is itself evaluated in the shared VBScript engine and converted to
                ' Boolean.
                Dim bExpression As Boolean = pVBScriptEngine.Evaluate(Expression)
                If Not bExpression Then
                    ' The chosen value is returned as it is, unless it is a string that does not
                    ' already start with a quote; such a string is wrapped in double quotes, so
                    ' abc gives "abc".
                    If FalseVal.GetType.Equals(GetType(String)) AndAlso Not FalseVal.ToString.StartsWith("'") AndAlso Not FalseVal.ToString.StartsWith("""") Then
                        Return addQuotes(FalseVal.ToString)
                    Else
                        Return FalseVal
                    End If
                Else
                    If TrueVal.GetType.Equals(GetType(String)) AndAlso Not TrueVal.ToString.StartsWith("'") AndAlso Not TrueVal.ToString.StartsWith("""") Then
                        Return addQuotes(TrueVal.ToString)
                    Else
                        Return TrueVal
                    End If
                End If
            End Function

            'Support für "StartsWithNUMBER()"-Funktion
            Public Function VBX_StartsWithNUMBER(ByVal Str As String) As String

                If Str IsNot Nothing AndAlso Str.Length > 0 Then
                    ' Returns the unquoted text "True" or "False", depending on whether the first
                    ' character is a digit; empty input gives "False".
                    Return ("0123456789".IndexOf(Left(Str, 1)) >= 0).ToString
                Else
                    Return False.ToString
                End If

            End Function
            'Replace in Strings #40596
            Public Function VBX_replace(ByVal Str As String, ByVal FromStr As String, ByVal ToStr As String) As String

                ' The result is always wrapped in double quotes, after one outer pair of matching
                ' quotes is stripped.
                Return addQuotes(Str.Replace(FromStr, ToStr))

            End Function

            'Funktionen für Stringbehandlung (TNR, TVN, TNN, TSP)
            Public Function VBX_TVN(ByVal Str As String) As String
                ' Collects characters up to the first digit, so "AB 12C" gives the quoted text
                ' "AB"; with no digit the whole trimmed string is kept.
                Dim RetStr As String = ""

                If Str IsNot Nothing AndAlso Str.Length > 0 Then
                    For i As Integer = 0 To Str.Length - 1
                        If "0123456789".IndexOf(Str(i)) >= 0 Then Exit For
                        RetStr &= Str(i)
                    Next
                End If

                Return addQuotes(RetStr.Trim)

            End Function

            ''' <summary>
            ''' Returns the first run of digits without quotes, so "AB12C34" gives 12; a string with
            ''' no digit gives "".
            ''' </summary>
            Public Function VBX_TNR(ByVal Str As String) As String
                Dim RetStr As String = ""

                If Str IsNot Nothing AndAlso Str.Length > 0 Then
                    Dim StartIndex As Integer = -1

                    For i As Integer = 0 To Str.Length - 1
                        If "0123456789".IndexOf(Str(i)) >= 0 Then
                            If StartIndex < 0 Then StartIndex = i
                        Else
                            If StartIndex >= 0 Then
                                RetStr = Mid(Str, StartIndex + 1, i - StartIndex)
                                Exit For

                            End If
                        End If
                    Next

                    If RetStr = "" Then
                        If StartIndex >= 0 Then
                            RetStr = Mid(Str, StartIndex + 1)
                        End If
                    End If
                End If

                Return RetStr.Trim

            End Function

            ''' <summary>
            ''' Returns, trimmed and quoted, everything from the first non-digit after the first
            ''' digit run, so "AB12C34" gives "C34"; a string that ends in that run gives an empty
            ''' quoted pair.
            ''' </summary>
            Public Function VBX_TNN(ByVal Str As String) As String
                Dim RetStr As String = ""

                If Str IsNot Nothing AndAlso Str.Length > 0 Then
                    Dim Flag As Boolean = False
                    For i As Integer = 0 To Str.Length - 1
                        If "0123456789".IndexOf(Str(i)) >= 0 Then
                            Flag = True
                        Else
                            If Flag Then
                                RetStr = Mid(Str, i + 1)
                                Exit For

                            End If
                        End If
                    Next
                End If

                Return addQuotes(RetStr.Trim)

            End Function

            ''' <summary>
            ''' Quotes are stripped from the string and from the separator before splitting, and the
            ''' chosen part is wrapped in double quotes; an empty string returns "", and an empty
            ''' separator returns the string unchanged.
            ''' </summary>
            Public Function VBX_StringPart(ByVal Str As String, ByVal Part As Object, ByVal SplitChar As String) As String

                If Str IsNot Nothing AndAlso Str.Length > 0 Then
                    If SplitChar IsNot Nothing AndAlso SplitChar.Length > 0 Then
                        Return addQuotes(TORTERIO_StringPart(removeQuotes(Str), CInt(Part), removeQuotes(SplitChar)))
                    Else
                        Return Str
                    End If
                Else
                    Return ""
                End If

            End Function

            ''' <summary>
            ''' Applies the VB Like operator to the unquoted texts and returns "True" or "False" in
            ''' double quotes; if either text is empty it returns "".
            ''' </summary>
            Public Function VBX_like(ByVal Str1 As String, ByVal Str2 As String) As String 'Check if Str1 matches the Like-pattern Str2

                If Str1 IsNot Nothing AndAlso Str1.Length > 0 _
                    AndAlso Str2 IsNot Nothing AndAlso Str2.Length > 0 Then

                    Return addQuotes((removeQuotes(Str1) Like removeQuotes(Str2)).ToString)

                Else
                    Return ""
                End If

            End Function

            ''' <summary>
            ''' Strips one outer pair only when both ends carry the same quote character, so 'a" is
            ''' left as it is.
            ''' </summary>
            Private Function removeQuotes(ByVal Str As String) As String

                If Str IsNot Nothing AndAlso Str.Length > 0 Then
                    Dim retStr = Str
                    If retStr.StartsWith("'") AndAlso retStr.EndsWith("'") Then
                        retStr = Mid(retStr, 2, retStr.Length - 2)
                    ElseIf retStr.StartsWith("""") AndAlso retStr.EndsWith("""") Then
                        retStr = Mid(retStr, 2, retStr.Length - 2)
                    End If
                    Return retStr
                Else
                    Return Str
                End If

            End Function

            ''' <summary>
            ''' Any outer quotes are removed first, so an already quoted value is not quoted twice;
            ''' null or empty input gives an empty quoted pair.
            ''' </summary>
            Private Function addQuotes(ByVal Str As String, Optional ByVal QuoteChar As String = """") As String

                Dim str_ As String = Str
                If str_ IsNot Nothing AndAlso str_.Length > 0 Then
                    Return QuoteChar & removeQuotes(str_) & QuoteChar
                Else
                    Return QuoteChar & QuoteChar 'ensure a valid, empty string will be returned
                End If

            End Function

            ''' <summary>
            ''' Resolves "VBX_" calls from the inside out by rewriting text. A call found after the
            ''' start is cut out and its parameters are evaluated recursively. The call is rebuilt
            ''' and evaluated on its own, and since it now starts at position 0 it goes to the
            ''' engine. Its result is spliced back and the whole text is processed again. Text with
            ''' no "VBX_" after position 0 goes to the VBScript engine.
            ''' </summary>
            Public Function evalVBExtenderFunctions(ByVal FormulaStr As String) As String
                Dim RetStr As String = ""

                If FormulaStr IsNot Nothing AndAlso FormulaStr.Length > 0 Then
                    Dim FuncIndex As Integer = FormulaStr.ToUpper.IndexOf(VBExtenderFunctionPrefix.ToUpper)

                    ' A "VBX_" at position 0 is not split out; it goes straight to the engine
                    ' branch below.
                    If FuncIndex >= 1 Then

                        Dim Part1 As String = Left(FormulaStr, FuncIndex)
                        ' Part1 is everything before the function name, and Part2 starts at the
                        ' name.
                        Dim Part2 As String = Mid(FormulaStr, FuncIndex + 1)

                        'Parameter und Matching-Bracket der Funktion einlesen und auswerten
                        Dim FuncNameStr As String = Part2.Split("("c)(0)

                        Dim FuncClosingBracketIndex As Integer = findMatchingBracket(Part2)

                        ' With "VBX_TVN('AB12')+1" as Part2, the closing bracket is at 15, the
                        ' parameter text is Mid(Part2, 9, 6) = "'AB12'", and Part3 is "+1".
                        If FuncClosingBracketIndex > 1 Then
                            Dim Part3 As String = Mid(Part2, FuncClosingBracketIndex + 1)
                            'VBX-Funktion auswerten und innerhalb der Kernel-Engine einsetzen(z.B. Res = vbevalres('"0")*5  >>  Res = "0"*5 )
                            Dim Parameter As String = Mid(Part2, FuncNameStr.Length + 2, FuncClosingBracketIndex - FuncNameStr.Length - 2)
                            Dim ParamList() As String = splitFunctionParameter(Parameter)

                            ' An empty parameter list, as in "VBX_F()", is reported as a syntax
                            ' error, so a VBX call needs at least one argument.
                            If ParamList IsNot Nothing AndAlso ParamList.GetUpperBound(0) >= 0 Then
                                For i As Integer = 0 To ParamList.GetUpperBound(0)
                                    ParamList(i) = evalVBExtenderFunctions(ParamList(i).Trim)
                                Next

                                Dim VBXfuncValue As String = evalVBExtenderFunctions(FuncNameStr & "(" & Join(ParamList, ",") & ")")

                                'Fehlertext zurückgeben: in die Formel eingesetzt würde sein VBX-Aufruf wieder ausgewertet
                                If VBXfuncValue.StartsWith("TORTERIO_VBExtender SyntaxError") Then
                                    RetStr = VBXfuncValue
                                Else
                                    ' The spliced text is evaluated again, which handles any
                                    ' further calls and the surrounding expression.
                                    RetStr = evalVBExtenderFunctions(Part1 & VBXfuncValue & Part3)
                                End If
                            Else
                                RetStr = "TORTERIO_VBExtender SyntaxError at '" & FuncNameStr & "' (missing parameter in '" & FormulaStr & "')"
                            End If
                        Else
                            RetStr = "TORTERIO_VBExtender SyntaxError at '" & FuncNameStr & "' (missing matching bracket in '" & FormulaStr & "')"
                        End If
                    Else
                        Dim bContainsFormula As Boolean = containsFormula(FormulaStr)
                        Try
                            'evaluate vb-functions:

                            'MS83 00848 -- 2020-06-26 -- VB-Formelauswertung
                            Dim vbxFormulaStr As String = FormulaStr
                            ' Every "VBX_" prefix is mapped case-insensitively to "VBX.VBX_" so
                            ' that script calls reach the host object.
                            If vbxFormulaStr.ToUpper.Contains(VBExtenderFunctionPrefix) Then
                                vbxFormulaStr = Replace(vbxFormulaStr, VBExtenderFunctionPrefix, "VBX.VBX_", , , CompareMethod.Text)
                            End If
                            ' Plain text that has spaces but no operators or "=" gets its spaces
                            ' replaced by a marker before evaluation; the marker is turned back
                            ' into spaces in the result further down.
                            If Not bContainsFormula _
                                AndAlso Not vbxFormulaStr.Contains("=") _
                                AndAlso vbxFormulaStr.Contains(" ") Then
                                vbxFormulaStr = vbxFormulaStr.Replace(" ", "XXXXX")
                            End If

                            RetStr = pVBScriptEngine.Evaluate(vbxFormulaStr).ToString

                            ' An undefined result gives back the rewritten formula text.
                            If RetStr.ToUpper = "[UNDEFINED]" Then
                                RetStr = vbxFormulaStr
                            End If

                            ' If the input was wrapped in single or double quotes and the result
                            ' carries neither that leading nor that trailing quote, the same quote
                            ' is put back around it.
                            If vbxFormulaStr.StartsWith("'") _
                                AndAlso vbxFormulaStr.EndsWith("'") Then

                                If Not RetStr.StartsWith("'") _
                                        AndAlso Not RetStr.EndsWith("'") Then
                                    RetStr = "'" & RetStr & "'"
                                End If

                            ElseIf vbxFormulaStr.StartsWith("""") _
                                AndAlso vbxFormulaStr.EndsWith("""") Then

                                If Not RetStr.StartsWith("""") _
                                        AndAlso Not RetStr.EndsWith("""") Then
                                    RetStr = """" & RetStr & """"
                                End If
                            End If

                        Catch vbxe As Exception 'Fehler beim Einlesen der VBX-Funktion abfangen und als Fehler zurückgeben
                            'MS83 00847 2020-05-28
                            MessageAdd("Fehler in VB-Evaluation ('" & FormulaStr & "')", "TORTERIO.TORTERIOTools.ISHVBXEvaluator.evalVBExtenderFunctions", vbxe)
                            ' The returned text starts with the prefix that the call branch above
                            ' checks, so the error is passed up instead of being evaluated again.
                            RetStr = "TORTERIO_VBExtender SyntaxError in XXX " & vbNewLine & FormulaStr & " XXX " _
                                     & vbxe.Message & " XXX "
                        End Try
                        If Not bContainsFormula Then
                            If RetStr.Contains("XXXXX") Then
                                RetStr = RetStr.Replace("XXXXX", " ")
                            End If
                        End If

                    End If
                End If

                Return RetStr

            End Function

            ''' <summary>
            ''' Returns True for text containing "VBX" (case-sensitive), a pair of round brackets or
            ''' any of + &amp; &lt; &gt; - * /; the result only decides whether spaces are masked.
            ''' </summary>
            Private Function containsFormula(ByVal FormulaStr As String) As Boolean
                Dim bRetVal As Boolean = False
                If String.IsNullOrWhiteSpace(FormulaStr) Then
                    bRetVal = False
                ElseIf FormulaStr.Contains("VBX") Then
                    bRetVal = True
                ElseIf FormulaStr.Contains("(") AndAlso FormulaStr.Contains(")") Then
                    bRetVal = True
                ElseIf FormulaStr.Contains("+") OrElse FormulaStr.Contains("&") OrElse FormulaStr.Contains("<") OrElse FormulaStr.Contains(">") OrElse
                        FormulaStr.Contains("-") OrElse
                        FormulaStr.Contains("*") OrElse
                        FormulaStr.Contains("/") Then
                    bRetVal = True
                End If
                Return bRetVal
            End Function

            ''' <summary>
            ''' Returns the 1-based position of the ")" that closes the first "(" outside quotes, or
            ''' -1 when there is none; "F(a,(b))+1" gives 8. Double quotes are mapped to single
            ''' quotes so both kinds toggle the same quote state.
            ''' </summary>
            Private Function findMatchingBracket(ByVal FormulaStr As String) As Integer
                Dim RetIndex As Integer = -1

                If FormulaStr IsNot Nothing AndAlso FormulaStr.Length > 0 Then
                    Dim BracketLevel As Integer = 0
                    Dim OpeningBracketFound As Boolean = False
                    Dim QuoteLevel As Integer = 0

                    Dim FormulaStr2 As String = FormulaStr.Replace(""""c, "'"c)

                    For i As Integer = 1 To FormulaStr2.Length
                        Select Case Mid(FormulaStr2, i, 1)
                            Case "'"
                                If QuoteLevel = 1 Then
                                    QuoteLevel = 0
                                Else
                                    QuoteLevel = 1
                                End If

                            Case "("
                                If QuoteLevel = 0 Then
                                    BracketLevel += 1
                                    OpeningBracketFound = True
                                End If

                            Case ")"
                                If QuoteLevel = 0 Then
                                    BracketLevel -= 1
                                End If

                        End Select

                        If QuoteLevel < 0 Then Exit For

                        If OpeningBracketFound AndAlso BracketLevel = 0 Then
                            RetIndex = i
                            Exit For

                        End If
                    Next
                End If

                Return RetIndex

            End Function

            ''' <summary>
            ''' Splits at commas outside quotes and brackets, so "'x,y',F(1,2),3" gives three parts.
            ''' Each parameter keeps its original quote characters, because characters are
            ''' classified from ParamStr2 but copied from ParamStr.
            ''' </summary>
            Private Function splitFunctionParameter(ByVal ParamStr As String) As String()
                Dim RetParamList() As String = {}

                If ParamStr IsNot Nothing AndAlso ParamStr.Length > 0 Then
                    Dim BracketLevel As Integer = 0
                    Dim CurParam As String = ""
                    Dim QuoteLevel As Integer = 0

                    Dim ParamStr2 As String = ParamStr.Replace(""""c, "'"c)

                    For i As Integer = 1 To ParamStr.Length
                        'Kein Bug! VB6-to-VBDOTNET-Conversion-Artefakt, da hier Chars verglichen werden!
                        Dim CurChar As Char = CChar(Mid(ParamStr2, i, 1))

                        CurParam &= Mid(ParamStr, i, 1)

                        Select Case CurChar
                            Case "'"
                                If QuoteLevel = 1 Then
                                    QuoteLevel = 0
                                Else
                                    QuoteLevel = 1
                                End If
                            Case "("
                                If QuoteLevel = 0 Then BracketLevel += 1
                            Case ")"
                                If QuoteLevel = 0 Then BracketLevel -= 1
                            Case ","
                                If QuoteLevel = 0 AndAlso BracketLevel = 0 Then
                                    ' Each top-level comma closes the current parameter, leaving
                                    ' the comma out, so "a,,b" gives an empty middle entry.
                                    ReDim Preserve RetParamList(RetParamList.GetUpperBound(0) + 1)
                                    RetParamList(RetParamList.GetUpperBound(0)) = Left(CurParam, CurParam.Length - 1)
                                    CurParam = ""
                                End If
                        End Select

                        'Letzten Parameter am Stringende einlesen
                        If i = ParamStr.Length AndAlso CurParam.Length > 0 _
                                AndAlso QuoteLevel = 0 AndAlso BracketLevel = 0 Then
                            ' The last parameter is added only if quotes and brackets are balanced
                            ' at the end, so an unbalanced tail is dropped; a trailing comma adds
                            ' no empty entry.
                            ReDim Preserve RetParamList(RetParamList.GetUpperBound(0) + 1)
                            RetParamList(RetParamList.GetUpperBound(0)) = CurParam
                            CurParam = ""
                        End If
                    Next
                End If

                Return RetParamList
            End Function

        End Class
    End Module

End Namespace
