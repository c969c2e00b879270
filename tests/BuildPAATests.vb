Imports Relatorios.PAA

''' <summary>
''' Feeds hand-written JSON to BuildPAA.GetRPT and checks which pages its book holds and in what
''' order.
''' </summary>
Public Class BuildPAATests

    ''' <summary>
    ''' One table with one row; Tabela swaps %A and %D for the activity and date without escaping,
    ''' so a quote in either would break the JSON.
    ''' </summary>
    Private Const Momento As String = "{""Tabela"":[{""Atividade"":""%A"",""Data"":""%D""}]}"

    Private Shared Function Tabela(atividade As String, data As String) As String
        Return Momento.Replace("%A", atividade).Replace("%D", data)
    End Function

    <Fact>
    Public Sub GetRPT_GivesTheTablePagesInOrderThenTheOverviewAndCharts()
        ' Three moments, the middle one without rows, then a whole-year table: 2 non-empty moments
        ' + 1 whole-year page + the overview, statistics and charts pages + 4 stacked charts gives
        ' the 10 pages expected.
        Dim json = "{""momentos"":[" & Tabela("Visita", "10/10") & ",{""Tabela"":[]}," & Tabela("Feira", "03/03") & "]," &
                   """aoLongoDoAno"":" & Tabela("Horta", "Todo o ano") & "," &
                   """VisaoGlobal"":{},""GeraGraficoAnoStack"":[{}]}"

        Dim livro = BuildPAA.GetRPT(json, "2024/2025", "7A", "Ana", "Escola", "Plano de turma")

        Assert.Equal(10, livro.Reports.Count)
        Dim tabelas = livro.Reports.Take(3).Cast(Of PAA_002Tabela)().ToList()
        Assert.Equal({"Visita", "Feira", "Horta"}, tabelas.Select(Function(t) CType(t.DataSource, PAA_002Tabela.Formula).Tabela(0)("Atividade")))
        ' Only the first table page carries the plan title.
        Assert.Equal({True, False, False}, tabelas.Select(Function(t) t.ModoPlanoTurma))
        Assert.Equal("Plano de turma", tabelas(0).TituloPlanoTurma)
        Assert.Equal("7A", tabelas(0).Cabecalho.NomeDaTurma)
        Assert.IsType(Of PAA_002Global)(livro.Reports(3))
        Assert.IsType(Of PAA_002TabelaEstatistica)(livro.Reports(4))
        Assert.IsType(Of PAA_002Graficos)(livro.Reports(5))
        Dim pilhas = livro.Reports.Skip(6).Select(Function(r) CType(r.DataSource, PAA_002Graficos_BarrasStackadas.formula)).ToList()
        Assert.Equal({"Categoria/Modalidade", "Estrutura/Área", "Ano de escolaridade", "Público-alvo"}, pilhas.Select(Function(f) f.SubTitulo))
        Assert.Equal("Distribuição ao longo do tempo", pilhas(0).Titulo)
        Assert.Single(pilhas(2).graficoBarrasStackadas)
    End Sub

    <Fact>
    Public Sub GetRPT_ReadsMomento1To3OnlyWhenMomentosIsEmpty()
        ' momento2 is left out, so a missing moment is simply skipped.
        Dim separados = """momento1"":" & Tabela("M1", "1") & ",""momento3"":" & Tabela("M3", "3")

        Dim semLista = BuildPAA.GetRPT("{""momentos"":[]," & separados & "}", "2024/2025", "7A", "Ana", "Escola", "Plano")
        Dim comLista = BuildPAA.GetRPT("{""momentos"":[" & Tabela("L", "0") & "]," & separados & "}", "2024/2025", "7A", "Ana", "Escola", "Plano")

        Assert.Equal({"M1", "M3"}, semLista.Reports.Take(2).Select(Function(r) CType(r.DataSource, PAA_002Tabela.Formula).Tabela(0)("Atividade")))
        Assert.True(CType(semLista.Reports(0), PAA_002Tabela).ModoPlanoTurma)
        Assert.False(CType(semLista.Reports(1), PAA_002Tabela).ModoPlanoTurma)
        ' 8 = the one listed moment + the 7 pages that follow the tables in the first test;
        ' momento1 and momento3 are ignored here.
        Assert.Equal(8, comLista.Reports.Count)
        Assert.Equal("L", CType(comLista.Reports(0).DataSource, PAA_002Tabela.Formula).Tabela(0)("Atividade"))
    End Sub

    <Fact>
    Public Sub GetRPT_GivesAnEmptyBookWhenNoTableHasRows()
        ' With no table rows the overview and chart pages are left out too, not just the tables.
        Dim livro = BuildPAA.GetRPT("{""momentos"":[{""Tabela"":[]}],""aoLongoDoAno"":{},""VisaoGlobal"":{}}", "2024/2025", "7A", "Ana", "Escola", "Plano")

        Assert.Empty(livro.Reports)
    End Sub

End Class
