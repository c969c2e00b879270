Imports Npgsql
Imports InovarMais.Core.Shared
Imports Relatorios.Alunos
Imports Relatorios.PAA

' Runs every job of the library on example/paa.json and on the school of example/seed.sql,
' reached through PLANODETURMA_DB, and prints what the reports hold.
Module Program

    ''' <summary>
    ''' The questionnaire id handed to the several-classes service below.
    ''' </summary>
    Private Const Questionario As String = "994DE5B7-023B-4505-A3C0-F2693879F9C9"

    Sub Main()
        Console.WriteLine("== BuildPAA.GetRPT (example/paa.json)")
        ' paa.json is read from AppContext.BaseDirectory, so the file must sit next to the built
        ' program, not in the working directory.
        Dim livro = PlanoDeTurma.BuildPAA.GetRPT(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "paa.json")), "2024/2025", "7.º A", "Ana Silva", "Escola Básica", "Plano de atividades")
        For Each pagina In livro.Reports
            ' Each page is tried as a table and, through its DataSource, as a stacked-bar formula;
            ' the table check wins when both match, and a page that matches neither only prints
            ' its type name.
            Dim tabela = TryCast(pagina, PAA_002Tabela)
            Dim pilha = TryCast(pagina.DataSource, PAA_002Graficos_BarrasStackadas.formula)
            If tabela IsNot Nothing Then
                Console.WriteLine($"{pagina.GetType().Name}  modo plano de turma: {tabela.ModoPlanoTurma} {tabela.TituloPlanoTurma}")
                ' CType throws InvalidCastException if a table page's DataSource is not a
                ' PAA_002Tabela.Formula.
                For Each linha In CType(tabela.DataSource, PAA_002Tabela.Formula).Tabela
                    Console.WriteLine("    " & String.Join(" | ", linha.Values))
                Next
            ElseIf pilha IsNot Nothing Then
                ' When graficoBarrasStackadas is Nothing, ?.Count yields Nothing and If turns it
                ' into 0 series.
                Console.WriteLine($"{pagina.GetType().Name}  {pilha.Titulo} / {pilha.SubTitulo}: {If(pilha.graficoBarrasStackadas?.Count, 0)} séries")
            Else
                Console.WriteLine(pagina.GetType().Name)
            End If
        Next

        ' The one-class service reads "Profissional" with the regular shape and BO2 with the
        ' vocational one; the several-classes service reads Profissional and BO2 with the
        ' vocational one.
        Configurar("PLANODETURMA_DB_BO2", "profissional")
        ' Configurar runs before each service is built and used, so the variable it sets already
        ' holds the connection with the right search path.
        Dim umaTurma As New PlanoDeTurma.GraficosCaracterizacaoService(1, AppItem.Regular, New InovarDal.DataStructRegular.ConfigTurmaCaracterizacao())
        Escrever("GraficosCaracterizacaoService.GenerateRpt", umaTurma.GenerateRpt("2024/2025", "Ana Silva", "Escola Básica", "7.º A", "Caracterização da turma"))
        Escrever("GraficosCaracterizacaoService.GenerateRptIsolado", umaTurma.GenerateRptIsolado("2024/2025", "EB206", "7.º A"))

        Configurar("PLANODETURMA_DB_PROFISSIONAL", "profissional")
        ' Maps each class id to its AppItem; here class 1 is EB and class 2 PROFISSIONAL.
        Dim variasTurmas As PlanoDeTurma.IGraficosCaracterizacaoX = New PlanoDeTurma.GraficosCaracterizacaoXService(New Dictionary(Of Integer, AppItem) From {{1, AppItem.EB}, {2, AppItem.PROFISSIONAL}}, Questionario)
        Escrever("GraficosCaracterizacaoXService.GenerateRpt", variasTurmas.GenerateRpt("2024/2025", "Ana Silva", "Escola Básica", "7.º A, 10.º P", "Caracterização das turmas"))
        Escrever("GraficosCaracterizacaoXService.GenerateRptIsolado", variasTurmas.GenerateRptIsolado("2024/2025", "EB206", "7.º A, 10.º P"))

        Console.WriteLine("== CalculaIdade and IsBetween")
        ' The first pair ends one day before the 14th birthday and the second starts on 29
        ' February, the cases where subtracting years alone gives a different age.
        Console.WriteLine($"CalculaIdade(2010-09-15, 2024-09-14) = {PlanoDeTurma.GraficosCaracterizacaoXService.CalculaIdade(#9/15/2010#, #9/14/2024#)}")
        Console.WriteLine($"CalculaIdade(2008-02-29, 2023-03-01) = {PlanoDeTurma.GraficosCaracterizacaoXService.CalculaIdade(#2/29/2008#, #3/1/2023#)}")
        Console.WriteLine($"IsBetween(5.0, 5, 10) = {PlanoDeTurma.IsBetween(5.0, 5, 10)}")
        ' NaN compares false with every number, so this shows how IsBetween treats it.
        Console.WriteLine($"IsBetween(NaN, 5, 10) = {PlanoDeTurma.IsBetween(Double.NaN, 5, 10)}")
    End Sub

    Private Sub Configurar(variavel As String, esquema As String)
        ' SearchPath makes unqualified table names resolve in esquema first, then in dbo; the
        ' other settings come from PLANODETURMA_DB.
        Dim ligacao As New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("PLANODETURMA_DB")) With {.SearchPath = esquema & ",dbo"}
        ' The variable is set only for this process, so a later call with the same name replaces
        ' it.
        Environment.SetEnvironmentVariable(variavel, ligacao.ConnectionString)
    End Sub

    Private Sub Escrever(nome As String, relatorio As Telerik.Reporting.Report)
        Console.WriteLine($"== {nome}")
        ' A report may be either type or neither, so both casts are checked on their own.
        Dim plano = TryCast(relatorio, Subreport_CaracterizacaoDaTurma)
        Dim isolado = TryCast(relatorio, EB206_CaracterizacaoDaTurmaComGraficos)
        If plano IsNot Nothing Then Console.WriteLine($"{plano.Titulo}: {plano.Cabecalho.NomeDaEscola}, {plano.Cabecalho.NomeDaTurma}, {plano.Cabecalho.AnoLetivo}, DT {plano.Cabecalho.DiretorTurma}")
        If isolado IsNot Nothing Then Console.WriteLine($"{isolado.Cabecalho.IDRelatorio}: {isolado.Cabecalho.AnoLetivoTurma}  várias turmas: {isolado.ModoComVariasTurmas} {isolado.Turma}")
        ' Each item of DataSource is cast to Tabela, so an item of any other type throws
        ' InvalidCastException.
        For Each tabela As Subreport_TabelaCaracterizacaoDaTurma.Tabela In relatorio.DataSource
            Console.WriteLine($"  {tabela.Titulo}")
            For Each linha In tabela.LinhasDaTabela
                Console.WriteLine($"    {linha.Descricao} | {linha.Numero} | {linha.Percentagem} {tabela.TituloPercentagem}")
            Next
            Console.WriteLine("    gráfico: " & String.Join("; ", tabela.DadosDoGrafico.Select(Function(d) $"{d.FieldName} {d.TotalField}")))
        Next
    End Sub

End Module
