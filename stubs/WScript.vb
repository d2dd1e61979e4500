' Stand-in for WScript.Shell (Windows Script Host, Windows only), made by VB CreateObject: its
' Environment, the process's environment variables as "NAME=value" strings.
Imports System.Runtime.InteropServices

Namespace WScript

    <ProgId("WScript.Shell")>
    Public Class Shell
        Public ReadOnly Property Environment(Optional ByVal Type As String = "SYSTEM") As List(Of String)
            Get
                Dim vars As New List(Of String)
                For Each v As DictionaryEntry In System.Environment.GetEnvironmentVariables()
                    vars.Add(v.Key & "=" & v.Value)
                Next
                vars.Sort(StringComparer.OrdinalIgnoreCase)
                Return vars
            End Get
        End Property
    End Class
End Namespace
