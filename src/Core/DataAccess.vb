Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>The data access that the BLL classes share: PostgreSQL through Npgsql, values always as parameters @p0, @p1, ...</summary>
    Public Class DataAccess
        ''' <summary>
        ''' Each call opens a new connection from the "Pharmacy" connection string. The caller owns
        ''' it and must dispose it, as GetDataTable and SaveStoreReturn do with Using.
        ''' </summary>
        Public Shared Function OpenConnection() As NpgsqlConnection
            Dim Connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Pharmacy").ConnectionString)
            Connection.Open()
            Return Connection
        End Function

        Public Shared Function NewCommand(ByVal Connection As NpgsqlConnection, ByVal Transaction As NpgsqlTransaction, ByVal Sql As String, ByVal ParamArray Values() As Object) As NpgsqlCommand
            Dim Command As New NpgsqlCommand(Sql, Connection, Transaction)
            For Index As Integer = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("p" & Index, If(Values(Index), DBNull.Value))
            Next
            Return Command
        End Function

        Public Shared Function GetDataTable(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim Result As New DataTable
            Using Connection As NpgsqlConnection = OpenConnection(), Adapter As New NpgsqlDataAdapter(NewCommand(Connection, Nothing, Sql, Values))
                Adapter.Fill(Result)
            End Using
            Return Result
        End Function
    End Class
End Namespace
