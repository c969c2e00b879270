Imports Npgsql
Imports InovarMais.Core

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test database: PLANODETURMA_DB names it (the README's test command sets it), and each test
''' writes its own rows into the tables of db/schema.sql.
''' </summary>
Public Module BaseDeDados

    Public ReadOnly Property Ligacao As String = Environment.GetEnvironmentVariable("PLANODETURMA_DB")

    ''' <summary>
    ''' Points BdItem.BO2 and BdItem.Profissional at their schemas for the service about to run;
    ''' every other database stays on PLANODETURMA_DB.
    ''' </summary>
    Public Sub Configurar(esquemaBO2 As String, esquemaProfissional As String)
        Environment.SetEnvironmentVariable("PLANODETURMA_DB_BO2", ComEsquema(esquemaBO2))
        Environment.SetEnvironmentVariable("PLANODETURMA_DB_PROFISSIONAL", ComEsquema(esquemaProfissional))
        SQL.Q(Ligacao, "do $$ declare t text; begin for t in select schemaname || '.' || tablename from pg_tables where schemaname in ('dbo', 'inovar', 'profissional') loop execute 'truncate ' || t; end loop; end $$")
    End Sub

    Private Function ComEsquema(esquema As String) As String
        If esquema Is Nothing Then Return Nothing
        Return New NpgsqlConnectionStringBuilder(Ligacao) With {.SearchPath = esquema & ",dbo"}.ConnectionString
    End Function

    ''' <summary>
    ''' The questionnaire of the tests, the one-class service's default.
    ''' </summary>
    Public Const Questionario As String = "994DE5B7-023B-4505-A3C0-F2693879F9C9"

    ''' <summary>
    ''' An active question of the 2024 questionnaire; with an answer type, one created by a user.
    ''' </summary>
    Public Sub Pergunta(ordem As Integer, propriedade As String, Optional tipo As String = Nothing, Optional legenda As String = Nothing, Optional intervalo As String = Nothing)
        Executar("insert into dbo.Caracterizacao_Pergunta values (2024, $1, $2, $3, $4, $5, true, $6, $7, $8)", Questionario, "P" & ordem, ordem, propriedade, legenda, tipo IsNot Nothing, tipo, intervalo)
    End Sub

    Public Sub Resposta(aluno As Integer, tipoDeEnsino As String, chave As String, valor As String)
        Executar("insert into dbo.Caracterizacao_Resposta values ($1, 2024, $2, $3, $4, $5)", aluno, tipoDeEnsino, Questionario, chave, valor)
    End Sub

    ''' <summary>
    ''' One answer that chose fifteen options, "A" to "O", past every chart's cap.
    ''' </summary>
    Public ReadOnly Property QuinzeOpcoes As String = "[" & String.Join(",", Enumerable.Range(0, 15).Select(Function(i) """" & ChrW(AscW("A") + i) & """")) & "]"

    Public Sub Executar(comandos As String, ParamArray valores() As Object)
        SQL.Q(Ligacao, comandos, valores.Select(Function(v) If(v, DBNull.Value)).ToArray())
    End Sub

    ''' <summary>
    ''' The rows of a table as "description number percentage".
    ''' </summary>
    Public Function Linhas(tabela As Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela) As String()
        Return tabela.LinhasDaTabela.Select(Function(l) l.Descricao & " " & l.Numero & " " & l.Percentagem.ToString(Globalization.CultureInfo.InvariantCulture)).ToArray()
    End Function

    Public Function Tabelas(relatorio As Telerik.Reporting.Report) As Dictionary(Of String, Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela)
        Return CType(relatorio.DataSource, List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela)).ToDictionary(Function(t) t.Titulo)
    End Function

End Module
