' Stand-in for Microsoft.ClearScript.Windows (the Windows script engines, not available here):
' JScriptEngine hands the work on to Jint, VBScriptEngine to Flee.
Imports Flee.PublicTypes
Imports Jint

Namespace Global.Microsoft.ClearScript.Windows

    Public Class JScriptEngine

        Private ReadOnly pEngine As New Jint.Engine()

        ''' <summary>Undefined reads "[undefined]"; other values come back as .NET objects.</summary>
        Public Function Evaluate(ByVal code As String) As Object
            Dim value As Jint.Native.JsValue = pEngine.Evaluate(code)
            If value.IsUndefined() Then Return "[undefined]"
            Return value.ToObject()
        End Function

    End Class

    Public Class VBScriptEngine

        Private ReadOnly pContext As New ExpressionContext()

        ''' <summary>As in VBScript, a name that is not declared reads as Empty ("[undefined]").</summary>
        Public Sub New()
            pContext.Imports.AddType(GetType(Math))
            AddHandler pContext.Variables.ResolveVariableType, Sub(sender, e) e.VariableType = GetType(Object)
            AddHandler pContext.Variables.ResolveVariableValue, Sub(sender, e) e.VariableValue = Nothing
        End Sub

        Public Sub AddHostObject(ByVal itemName As String, ByVal target As Object)
            pContext.Variables(itemName) = target
        End Sub

        ''' <summary>VBScript's string operator &amp; outside string literals becomes Flee's +.</summary>
        Public Function Evaluate(ByVal code As String) As Object
            Dim parts As String() = code.Split(""""c)
            For i As Integer = 0 To parts.Length - 1 Step 2
                parts(i) = parts(i).Replace("&", "+")
            Next
            Dim value As Object = pContext.CompileDynamic(String.Join("""", parts)).Evaluate()
            If value Is Nothing Then Return "[undefined]"
            Return value
        End Function

    End Class

End Namespace
