' Stand-in for the JRO COM library's JetEngine (Microsoft Jet and Replication Objects; there is no
' COM and no Jet engine here). CompactDatabase writes the source database unchanged to the target:
' the copy is a working database, only not compacted.
Imports System.Data.Common

Namespace JRO
    Public Class JetEngine
        Public Sub CompactDatabase(SourceConnection As String, DestConnection As String)
            IO.File.Copy(DataSource(SourceConnection), DataSource(DestConnection))
        End Sub

        Private Shared Function DataSource(ConnectionString As String) As String
            Dim Builder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Return CStr(Builder("Data Source"))
        End Function
    End Class
End Namespace
