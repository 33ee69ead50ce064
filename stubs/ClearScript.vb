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

        Public Sub New()
            pContext.Imports.AddType(GetType(Math))
        End Sub

        Public Sub AddHostObject(ByVal itemName As String, ByVal target As Object)
            pContext.Variables(itemName) = target
        End Sub

        Public Function Evaluate(ByVal code As String) As Object
            Return pContext.CompileDynamic(code).Evaluate()
        End Function

    End Class

End Namespace
