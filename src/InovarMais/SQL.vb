Imports Npgsql

Namespace Global.InovarMais.Core

    ''' <summary>
    ''' Runs SQL on the school's databases. Each database is an Npgsql connection string read from
    ''' the environment: PLANODETURMA_DB_&lt;database name in upper case&gt; when set, else
    ''' PLANODETURMA_DB.
    ''' </summary>
    Public Class SQL

        Public Shared Function GetConnectionString(bd As BdItem) As String
            Dim ligacao = Environment.GetEnvironmentVariable("PLANODETURMA_DB_" & bd.ToString().ToUpperInvariant())
            If String.IsNullOrEmpty(ligacao) Then ligacao = Environment.GetEnvironmentVariable("PLANODETURMA_DB")
            Return ligacao
        End Function

        ''' <summary>
        ''' The name of the database that the connection string of bd points at.
        ''' </summary>
        Public Shared Function GetBdName(bd As BdItem) As String
            Return New NpgsqlConnectionStringBuilder(GetConnectionString(bd)).Database
        End Function

        Public Shared Function Q(bd As BdItem, sql As String, ParamArray valores() As Object) As DataTable
            Return Q(GetConnectionString(bd), sql, valores)
        End Function

        ''' <summary>
        ''' Runs sql on the connection string given and returns its rows. The values are handed in
        ''' order as the parameters $1, $2, ...
        ''' </summary>
        Public Shared Function Q(ligacao As String, sql As String, ParamArray valores() As Object) As DataTable
            Using con As New NpgsqlConnection(ligacao)
                con.Open()
                Using cmd As New NpgsqlCommand(sql, con)
                    For Each valor In valores
                        cmd.Parameters.Add(New NpgsqlParameter With {.Value = valor})
                    Next
                    Dim tabela As New DataTable
                    Using leitor = cmd.ExecuteReader()
                        tabela.Load(leitor)
                    End Using
                    Return tabela
                End Using
            End Using
        End Function

    End Class

End Namespace
