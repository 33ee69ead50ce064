Imports Microsoft.ClearScript.Windows
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel
    ''' <summary>
    ''' The public function turns an OOC formula into a result string in stages: the scale
    ''' placeholder, attribute placeholders, linked-element references, then JScript evaluation and
    ''' a textual clean-up of the result. It calls itself with IsRecursive set to True so that a
    ''' linked element's attributes are substituted without following more links or running script.
    ''' </summary>
    Public Module M_FormulaEvalJS

#Region "JScript-Formelreplics"

        Private Const pRetryMax As Integer = 4
        Private pRetryCounter As Integer = 0
        ''' <summary>
        ''' Created on the first formula that needs scripting and kept for all later calls, so every
        ''' evaluation in the process runs in this one engine instance.
        ''' </summary>
        Private pJScriptEngine As JScriptEngine = Nothing

        'OOC-Formel-Auswertung mit JScript (PUBLIC-Wrapping)
        'MS61 CAX 00562 2013-04-08 Erweiterung um Pnt
        Public Function OOCFormulaEval(ByVal FormulaStr As String, _
                                        ByRef OOCAttributes As Collection, _
                                        ByVal Pnt As OOCGeomBaseXYZR, _
                                        ByVal OOCDispRepScale As Double, _
                                        ByRef OOCKernel As Application, _
                                        ByVal IsRecursive As Boolean _
                                        ) As String
            'OOC-Überladung:
            Dim RetFormulaStr As String = ""
            ' Marker put in front of each value produced by a "<<NAME;format>>" placeholder. A
            ' script error on such a formula is not logged, and the marker is stripped at the end,
            ' so "<<LEN;0.00>>" with LEN = "12,5" returns "12.50".
            Dim NumberFormatter As String = "ANFIxforMAT"

            Dim tmpFormulaStr As String
            Dim i1 As Integer
            Dim i2 As Integer

            Try
                'OOCDispRep-Scale überall herauskürzen
                tmpFormulaStr = FormulaStr.Trim

                ' Every occurrence is replaced case-insensitively by the scale written with a dot
                ' decimal, so a scale of 0.5 gives "0.5"; when the scale is zero or negative the
                ' placeholders stay in the text.
                Do While OOCDispRepScale > 0 AndAlso tmpFormulaStr.ToUpper.Contains("<<OOCDISPREPSCALE>>")
                    i1 = tmpFormulaStr.ToUpper.IndexOf("<<OOCDISPREPSCALE>>")
                    i2 = i1 + Len("<<OOCDISPREPSCALE>>")
                    tmpFormulaStr = tmpFormulaStr.Substring(0, i1) & OOCDispRepScale.ToString(Globalization.CultureInfo.InvariantCulture) & tmpFormulaStr.Substring(i2)
                Loop

                ' Only one leading "=" is removed, after trimming, so "=<<A>>+1" continues as
                ' "<<A>>+1".
                If tmpFormulaStr.StartsWith("=") Then
                    tmpFormulaStr = tmpFormulaStr.Substring(1)
                End If

                If OOCAttributes IsNot Nothing AndAlso OOCAttributes.Count > 0 Then
                    ' Attributes are handled in collection order, and for each one the inner loop
                    ' repeats until none of its placeholder forms is left: "<<NAME>>",
                    ' "<<NAME;format>>" or, for names ending in "||||WINKEL", "<<WINKEL>>". Names
                    ' are compared in upper case, so placeholders are case-insensitive.
                    For Each OOCAttribute As TORTERIOAttribute In OOCAttributes
                        Do
                            Dim tmpFormulaAttStr As String = "<<" & OOCAttribute.Name.ToUpper & ">>"
                            If tmpFormulaStr.ToUpper.Contains(tmpFormulaAttStr) Then
                                i1 = tmpFormulaStr.ToUpper.IndexOf(tmpFormulaAttStr)
                                i2 = i1 + Len(tmpFormulaAttStr)
                                Dim tmpFormulaNewValStr As String = OOCAttribute.Value.ToString
                                ' A value that equals its own placeholder would be found again on
                                ' the next pass and the loop would never end, so "**NAME**" is put
                                ' in instead.
                                If tmpFormulaNewValStr.ToUpper = tmpFormulaAttStr Then
                                    tmpFormulaNewValStr = "**" & OOCAttribute.Name.ToUpper & "**" 'Sicherstellen, dass leer != null.
                                End If
                                ' Double values get a dot decimal whatever separator the current
                                ' culture wrote, so 2,5 becomes "2.5".
                                If OOCAttribute.Value.GetType.Equals(GetType(Double)) Then
                                    tmpFormulaNewValStr = tmpFormulaNewValStr.Replace(",", ".")
                                ElseIf "-0123456789".IndexOf(Left(tmpFormulaNewValStr, 1)) >= 0 Then 'MS48 CAX 00289 2010-10-28 VBX Val-Konvertierung auch für PropertyAttributes
                                    Dim tmpFormulaNewValStr_Tmp As String = tmpFormulaNewValStr.Replace(",", ".")
                                    If tmpFormulaNewValStr_Tmp.IndexOf(".") = tmpFormulaNewValStr_Tmp.LastIndexOf(".") Then tmpFormulaNewValStr = tmpFormulaNewValStr_Tmp
                                End If
                                tmpFormulaStr = tmpFormulaStr.Substring(0, i1) & tmpFormulaNewValStr & tmpFormulaStr.Substring(i2)
                            ElseIf tmpFormulaStr.ToUpper.Contains("<<" & OOCAttribute.Name.ToUpper & ";") Then
                                i1 = tmpFormulaStr.ToUpper.IndexOf("<<" & OOCAttribute.Name.ToUpper & ";")
                                ' The placeholder ends at the first ">>" after its start, and i2
                                ' points just past it.
                                i2 = tmpFormulaStr.IndexOf(">>", i1 + 2) + 2
                                ' Val reads the value after the comma-to-dot change; text that
                                ' does not start with a number yields 0, so zero is what gets
                                ' formatted.
                                Dim tmpAttValue As Double = Val(OOCAttribute.Value.ToString.Replace(",", "."))
                                Dim tmpFormulaStrFormat As String = tmpFormulaStr.Substring(i1 + ("<<" & OOCAttribute.Name.ToUpper & ";").Length)
                                ' The format is the text between the ";" and the next ">>", such
                                ' as "0.00" in "<<LEN;0.00>>", and it is applied with the
                                ' invariant culture.
                                tmpFormulaStrFormat = Left(tmpFormulaStrFormat, tmpFormulaStrFormat.IndexOf(">>"))
                                Dim tmpNewValue As String = NumberFormatter & tmpAttValue.ToString(tmpFormulaStrFormat, Globalization.CultureInfo.InvariantCulture)
                                tmpFormulaStr = tmpFormulaStr.Substring(0, i1) & tmpNewValue & tmpFormulaStr.Substring(i2)
                            ElseIf OOCAttribute.Name.ToUpper Like "*||||WINKEL" AndAlso tmpFormulaStr.ToUpper.Contains("<<WINKEL>>") Then
                                'MS59 sonderregel berücksichtigen
                                i1 = tmpFormulaStr.ToUpper.IndexOf("<<WINKEL>>")
                                i2 = i1 + Len("<<WINKEL>>")
                                tmpFormulaStr = tmpFormulaStr.Substring(0, i1) & OOCAttribute.Value.ToString.Replace(",", ".") & tmpFormulaStr.Substring(i2)
                            Else
                                Exit Do
                            End If
                        Loop
                    Next
                End If

                ' References are resolved only in the top-level call and only when a point is
                ' given. Each pass takes the first ")>>" and the nearest "<<" before it, so
                ' "<<LEN(2)>>" becomes the LEN attribute of the first element the kernel returns
                ' for position 2 at that point.
                If Not IsRecursive AndAlso Pnt IsNot Nothing Then
                    'IrZeRefStr
                    Do While tmpFormulaStr.IndexOf("<<") >= 0 AndAlso tmpFormulaStr.IndexOf(">>") >= 0
                        Dim tmpFormulaLinkedPar As String

                        i1 = tmpFormulaStr.IndexOf(")>>")
                        If i1 > 0 Then
                            'MS61 CAX 00561 2013-07-29 Korr bei mehrfacher Klammernutzung in VBX
                            tmpFormulaLinkedPar = Left(tmpFormulaStr, i1)
                            ' i0 is the index just after that "<<"; LastIndexOf gives -1 when
                            ' there is none, which makes i0 equal 1 and ends the loop.
                            Dim i0 As Integer = tmpFormulaLinkedPar.LastIndexOf("<<") + 2
                            If i0 >= 2 Then
                                ' The reference runs from after "<<" up to but not including ")",
                                ' so "<<LEN(2)>>" gives "LEN(2".
                                tmpFormulaLinkedPar = tmpFormulaStr.Substring(i0, i1 - i0)
                                If tmpFormulaLinkedPar.IndexOf("(") > 0 Then
                                    Dim tmpNewLinkedPar As String = ""
                                    ' The reference is split at "(" into the attribute name and
                                    ' the position text, and Val then reads the position, so a
                                    ' non-numeric position becomes 0.
                                    Dim tmpLinkedPar As String = TORTERIO_StringPart(tmpFormulaLinkedPar, 0, "(")
                                    Dim tmpLinkedElemPos As String = TORTERIO_StringPart(tmpFormulaLinkedPar, 1, "(").Trim
                                    If tmpLinkedElemPos.Length > 0 Then
                                        'MS71 1.1.9327.24663 Zweiter Parameter löschen, PNT Elementliste auf Array umgestellt
                                        Dim tmpLinkedElem_Colletion As TORTERIOArray = OOCKernel.GetElementsByPoint(CInt(Val(tmpLinkedElemPos)), Pnt)
                                        If tmpLinkedElem_Colletion IsNot Nothing AndAlso tmpLinkedElem_Colletion.Count > 0 Then
                                            Dim tmpLinkedElem As OOCGeomBase = tmpLinkedElem_Colletion(0) 'definitiv kein 'leeres' Element
                                            If tmpLinkedElem IsNot Nothing Then
                                                ' The linked value comes from a recursive call on
                                                ' "<<NAME>>" with the element's attributes, which
                                                ' only substitutes placeholders.
                                                tmpNewLinkedPar = OOCFormulaEval(("<<" & tmpLinkedPar & ">>"), tmpLinkedElem.Attributes, Nothing, OOCDispRepScale, OOCKernel, True)
                                            End If
                                        End If
                                    End If

                                    ' The whole "<<...)>>" span is replaced, from the "<<" at i0 -
                                    ' 2 to past ")>>" at i1 + 3; when no element is found the
                                    ' reference becomes an empty string.
                                    tmpFormulaStr = tmpFormulaStr.Substring(0, i0 - 2) & tmpNewLinkedPar & tmpFormulaStr.Substring(i1 + 3)
                                Else
                                    ' A reference with no "(" after its first character, a missing
                                    ' "<<" or no ")>>" ends the loop, and any placeholders still
                                    ' left stay in the text.
                                    Exit Do
                                End If
                            Else
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If
                    Loop
                End If

                ' Recursive calls return the substituted text as it is, without evaluating it.
                If Not IsRecursive Then
                    If tmpFormulaStr.Length > 0 Then
                        Try
                            'MS55 keine Berücksichtigung von . in den Suchparametern
                            If tmpFormulaStr.IndexOfAny(",/-+*)%=?^ '".ToCharArray) >= 0 Then
                                Dim tmpFormulaStr_ As String = tmpFormulaStr
                                ' IndexOfAny returns 0 only when the text starts with a single
                                ' quote, and that case is left alone; otherwise the quoted
                                ' literals TRUE, True, FALSE and False are lowered to 'true' and
                                ' 'false'.
                                If tmpFormulaStr_.ToUpper.IndexOfAny({"'"c}) <> 0 Then
                                    tmpFormulaStr_ = tmpFormulaStr_.Replace("'FALSE'", "'false'").Replace("'False'", "'false'")
                                    tmpFormulaStr_ = tmpFormulaStr_.Replace("'TRUE'", "'true'").Replace("'True'", "'true'")
                                    tmpFormulaStr = tmpFormulaStr_
                                End If
                                If pJScriptEngine Is Nothing Then
                                    pJScriptEngine = New JScriptEngine
                                End If

                                'MS49-01
                                'MS79 Replace für tmpFormulaStr zur Korrektur von "VAL(" und "Left(", "Right(" etc. vor Scripting-Engine entfernt
                                If tmpFormulaStr.IndexOf("\") >= 0 Then
                                    RetFormulaStr = pJScriptEngine.Evaluate(tmpFormulaStr.Replace("\", "//")).ToString.Replace("//", "\")
                                Else
                                    RetFormulaStr = pJScriptEngine.Evaluate(tmpFormulaStr).ToString
                                End If

                                ' An undefined script result gives back the substituted formula
                                ' text.
                                If RetFormulaStr = "[undefined]" Then
                                    RetFormulaStr = tmpFormulaStr
                                End If

                                ' Results that contain "99999" are rounded to six decimals, so
                                ' "2.9999999999999996" becomes "3". Text with a dot is read and
                                ' written with the invariant culture; text without a dot uses the
                                ' current culture.
                                If IsNumeric(RetFormulaStr) Then 'Vermeidung von unnötigen Rundungsfehlern bei Longs bzw Integers
                                    If RetFormulaStr.Contains(".") AndAlso RetFormulaStr.Contains("99999") Then 'Punkt: von JScript geschrieben, kulturunabhängig lesen und schreiben
                                        RetFormulaStr = Math.Round(Double.Parse(RetFormulaStr, Globalization.CultureInfo.InvariantCulture), 6).ToString(Globalization.CultureInfo.InvariantCulture)
                                    ElseIf RetFormulaStr.Contains("99999") Then
                                        RetFormulaStr = CStr(Math.Round(CDbl(RetFormulaStr), 6)) 'Rundungsgefahr bei langen Zahleneinträgen
                                    End If
                                End If
                            Else
                                RetFormulaStr = tmpFormulaStr
                            End If
                        Catch JScriptErr As Exception

                            ' On a script error the substituted text is returned. A message
                            ' mentioning a quoted bracket is logged as an error; any other message
                            ' is logged together with the substituted values, unless the text
                            ' holds the NumberFormatter marker, in which case nothing is logged.
                            RetFormulaStr = tmpFormulaStr

                            'MS58 CAX 00357 2012-10-11 Fehlermeldung VBX-Funktionen abfangen -> Pipelinekontext 
                            If JScriptErr.Message.Contains("""(") OrElse _
                                JScriptErr.Message.Contains(""")") Then
                                MessageAdd2("Error evaluating formula: '" & FormulaStr & "'", JScriptErr, MsgTypes.ErrorMsg)
                            ElseIf Not tmpFormulaStr.Contains(NumberFormatter) Then
                                MessageAdd2("Error evaluating formula: '" & FormulaStr & "'" & vbNewLine &
                                           " with values: '" & tmpFormulaStr & "'", JScriptErr)
                            End If
                        End Try
                    End If
                Else
                    RetFormulaStr = tmpFormulaStr
                End If

                'Korrektur für doppelte +/- Zeichen nach Substitution
                Do While RetFormulaStr.IndexOf("--") >= 0
                    RetFormulaStr = RetFormulaStr.Replace("--", "-")
                Loop
                'Korrektur für Folien in der X-Position
                If RetFormulaStr.EndsWith("'-") Then
                    RetFormulaStr = Left(RetFormulaStr, RetFormulaStr.Length - 2) & "-"
                ElseIf RetFormulaStr.EndsWith("''-'") Then
                    RetFormulaStr = Left(RetFormulaStr, RetFormulaStr.Length - 4) & "-" 'MS46 CAX 00275 2010-07-23 Anpassung
                ElseIf RetFormulaStr.EndsWith("-") Then
                    RetFormulaStr = Left(RetFormulaStr, RetFormulaStr.Length - 1)
                End If
                If RetFormulaStr.Contains(NumberFormatter) Then
                    RetFormulaStr = RetFormulaStr.Replace(NumberFormatter, "")
                End If
            Catch JSErr As Exception
                RetFormulaStr = "Error evaluating formula: '" & FormulaStr & "'"
                MessageAdd2("Error evaluating formula: '" & FormulaStr & "'", JSErr, MsgTypes.ErrorMsg)
            End Try

            Return RetFormulaStr
        End Function


#End Region

    End Module
End Namespace
