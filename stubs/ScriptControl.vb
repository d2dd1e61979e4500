' Stand-in for MSScriptControl.ScriptControl (the Windows Script Control COM object): Language and
' Eval, the members the template engine calls to test {if:} conditions. "JavaScript" (JScript) is
' evaluated by the Jint interpreter from NuGet; VBScript has no interpreter here and is refused.
Imports System.Runtime.InteropServices

Namespace MSScriptControl

    <ProgId("MSScriptControl.ScriptControl")>
    Public Class ScriptControl
        Public Property Language As String = ""
        Private Engine As Jint.Engine

        ' The value of one expression: Boolean, Double or String as the script gives it.
        Public Function Eval(ByVal Expression As String) As Object
            If Not String.Equals(Language, "JavaScript", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(Language, "JScript", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Script language not supported: " & Language)
            End If
            If Engine Is Nothing Then Engine = New Jint.Engine()
            Return Engine.Evaluate(Expression).ToObject()
        End Function
    End Class
End Namespace
