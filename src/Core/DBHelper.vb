Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>Opens the connection named AppDB in Web.config and fills a DataTable; Values go in as @p0, @p1, ...</summary>
    Public Class DBHelper

        Public Shared Function FillTable(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim dt As New DataTable
            Using cn As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("AppDB").ConnectionString), cmd As New NpgsqlCommand(Sql, cn)
                For i As Integer = 0 To Values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, Values(i))
                Next
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

    End Class

End Namespace
