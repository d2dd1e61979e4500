' Stand-in for JRO.JetEngine (Jet Replication Objects, Windows only), made by VB CreateObject:
' CompactDatabase writes a compacted copy of the "Access file", here a SQLite file, with VACUUM INTO.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports Mono.Data.Sqlite

Namespace JRO

    <ProgId("JRO.JetEngine")>
    Public Class JetEngine
        ' Both are Jet connection strings; the destination file must not exist yet.
        Public Sub CompactDatabase(ByVal SourceConnection As String, ByVal DestConnection As String)
            Dim dst = Regex.Match(DestConnection, "Data Source=([^;]+)", RegexOptions.IgnoreCase)
            If Not dst.Success Then Throw New ArgumentException("No Data Source in " & DestConnection)
            Using db = SqlDialect.Connect(SourceConnection)
                Dim cmd As New SqliteCommand("VACUUM INTO @file", db)
                cmd.Parameters.AddWithValue("@file", dst.Groups(1).Value.Trim())
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
