' Turns per-student answers into chart-and-table pairs for a class characterisation report, and
' renders them as Telerik reports. The GraficoGenerico overloads pad the answer lists to the
' number of students and expand JSON-encoded answers. They count each distinct answer and store
' the result in the shared dGraficos dictionary under its title. ManageOutros reorders each stored
' entry and folds rows beyond a cap into one "Outras respostas" row. GenerateRpt and
' GenerateRptIsolado copy every entry, in dGraficos enumeration order, into one subreport table
' each.
Imports InovarDal
Imports Relatorios.Alunos
Imports Caracterizacao.Helpers
Imports Telerik.Reporting
Imports InovarMais.Core
Imports InovarMais.Reporting
Imports Relatorios.PAA
Imports Relatorios.Alunos.EB205_PlanoTurma
Imports ServiceStack.Text

Partial Public Class GraficosCaracterizacaoService

    ''' <summary>
    ''' Reworks every entry in dGraficos in place. The chart rows and the table rows are handled
    ''' separately, by the same rules.
    ''' </summary>
    Private Sub ManageOutros()
        For Each kvp As KeyValuePair(Of String, GraficoETabela) In dGraficos
            ' The cap counts the aggregated row, so a pie chart shows at most 12 slices and a bar
            ' chart at most 10 bars.
            Dim maxC = If(kvp.Value.Circular, 12, 10)
            ' Interval entries keep the lower-bound order that GraficoGenerico gave them. All
            ' other entries are ranked by count, so the largest answers survive the cut below.
            If Not kvp.Value.Intervalos Then
                kvp.Value.DSGrafico = kvp.Value.DSGrafico.OrderByDescending(Function(x) x.Value).ToList()
                kvp.Value.DSTabela = kvp.Value.DSTabela.OrderByDescending(Function(x) x.Valor).ToList()
            End If
            Dim ordenaGraficoPorNome As Boolean

            ' When every count is zero, the ranking means nothing, so the rows fall back to
            ' alphabetical order. The check runs before folding, so it sees every original row.
            ordenaGraficoPorNome = If(kvp.Value.DSGrafico.Any(Function(x) x.Value <> 0) OrElse kvp.Value.Intervalos, False, True)

            ' For example, a pie chart with 15 rows keeps the top 11 and appends one row that sums
            ' the remaining 4, giving 12 rows.
            If kvp.Value.DSGrafico.Count > maxC Then
                Dim defaultList As List(Of GraficoETabela.ItemGrafico) = kvp.Value.DSGrafico.Take(maxC - 1).ToList()
                Dim restoList As List(Of GraficoETabela.ItemGrafico) = kvp.Value.DSGrafico.Skip(maxC - 1).Take(kvp.Value.DSGrafico.Count - (maxC - 1)).ToList()
                defaultList.Add(New GraficoETabela.ItemGrafico With {.SerieName = "Outras respostas", .FieldName = "Outras respostas", .Value = restoList.Sum(Function(x) x.Value)})
                kvp.Value.DSGrafico = defaultList
            End If

            ' The name sort runs after folding, so "Outras respostas" lands alphabetically among
            ' the other rows.
            If ordenaGraficoPorNome Then
                kvp.Value.DSGrafico = kvp.Value.DSGrafico.OrderBy(Function(x) x.SerieName).ToList
            End If

            Dim ordenaTabelaPorNome As Boolean

            ' The table gets its own zero check, independent of the chart decision.
            ordenaTabelaPorNome = If(kvp.Value.DSTabela.Any(Function(x) x.Valor <> 0) OrElse kvp.Value.Intervalos, False, True)

            If kvp.Value.DSTabela.Count > maxC Then
                Dim defaultList As List(Of GraficoETabela.ItemTabela) = kvp.Value.DSTabela.Take(maxC - 1).ToList()
                Dim restoList As List(Of GraficoETabela.ItemTabela) = kvp.Value.DSTabela.Skip(maxC - 1).Take(kvp.Value.DSTabela.Count - (maxC - 1)).ToList()
                ' Percentages are summed along with the counts, so the folded row keeps the
                ' combined share of the rows it replaces.
                defaultList.Add(New GraficoETabela.ItemTabela With {.Designacao = "Outras respostas", .Valor = restoList.Sum(Function(x) x.Valor), .Percentagem = restoList.Sum(Function(x) x.Percentagem)})
                kvp.Value.DSTabela = defaultList
            End If

            If ordenaTabelaPorNome Then
                kvp.Value.DSTabela = kvp.Value.DSTabela.OrderBy(Function(x) x.Designacao).ToList
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the embedded class report. The header is built from the year, class director, school
    ''' and class. There is one subreport table per chart entry, with table rows and chart points
    ''' copied field by field.
    ''' </summary>
    Public Function GenerateRpt(anoLetivo As String, DT As String, escola As String, turma As String, titulo As String) As Report
        Dim cons As New Construtor With {.AnoLetivo = anoLetivo, .DiretorTurma = DT, .NomeDaEscola = escola, .NomeDaTurma = turma}
        Dim lSubTabCarac As New List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela)

        For Each kvp As KeyValuePair(Of String, GraficoETabela) In dGraficos
            Dim newTab As New Subreport_TabelaCaracterizacaoDaTurma.Tabela
            ' An entry is drawn as a bar chart unless it was marked circular.
            newTab.isGraficoBarras = Not kvp.Value.Circular
            newTab.SuprimeColunaNumero = kvp.Value.EscondeColunaNumero
            newTab.Titulo = kvp.Value.Titulo
            newTab.TituloPercentagem = "%"
            ' The percentage column header is blanked, but the percentage values are still copied.
            If kvp.Value.EscondeTituloPercentagem Then
                newTab.TituloPercentagem = ""
            End If
            newTab.LinhasDaTabela = New List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha)
            For Each c In kvp.Value.DSTabela
                Dim nLinha As New Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha
                nLinha.Descricao = c.Designacao
                nLinha.Numero = CInt(c.Valor)
                nLinha.Percentagem = c.Percentagem
                newTab.LinhasDaTabela.Add(nLinha)
            Next

            newTab.DadosDoGrafico = New List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados)
            For Each graf As GraficoETabela.ItemGrafico In kvp.Value.DSGrafico
                Dim novoDado As New Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados
                novoDado.FieldName = graf.FieldName
                novoDado.SerieName = graf.SerieName
                novoDado.TotalField = CInt(graf.Value)
                newTab.DadosDoGrafico.Add(novoDado)
            Next
            lSubTabCarac.Add(newTab)
        Next
        ' The report is built with the header first, and the table list is attached afterwards.
        Dim rpt As New Subreport_CaracterizacaoDaTurma(cons, titulo)
        rpt.setToSubTabelaCaracterizacaoDaTurma(lSubTabCarac)
        Return rpt
    End Function

    ''' <summary>
    ''' Does the same mapping as GenerateRpt, but for the standalone report type. Its header joins
    ''' the year and class as anoLetivo &amp; " - " &amp; turma.
    ''' </summary>
    Public Function GenerateRptIsolado(anoLetivo As String, idRelatorio As String, turma As String) As Report
        Dim cons As New EB206_CaracterizacaoDaTurmaComGraficos.Construtor With {.AnoLetivoTurma = anoLetivo & " - " & turma, .IDRelatorio = idRelatorio, .NomeTurma = turma}
        Dim lSubTabCarac As New List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela)

        For Each kvp As KeyValuePair(Of String, GraficoETabela) In dGraficos
            Dim newTab As New Subreport_TabelaCaracterizacaoDaTurma.Tabela
            newTab.isGraficoBarras = Not kvp.Value.Circular
            newTab.SuprimeColunaNumero = kvp.Value.EscondeColunaNumero
            newTab.Titulo = kvp.Value.Titulo
            newTab.TituloPercentagem = "%"
            If kvp.Value.EscondeTituloPercentagem Then
                newTab.TituloPercentagem = ""
            End If
            newTab.LinhasDaTabela = New List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha)
            For Each c In kvp.Value.DSTabela
                Dim nLinha As New Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha
                nLinha.Descricao = c.Designacao
                nLinha.Numero = CInt(c.Valor)
                nLinha.Percentagem = c.Percentagem
                newTab.LinhasDaTabela.Add(nLinha)
            Next

            newTab.DadosDoGrafico = New List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados)
            For Each graf As GraficoETabela.ItemGrafico In kvp.Value.DSGrafico
                Dim novoDado As New Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados
                novoDado.FieldName = graf.FieldName
                novoDado.SerieName = graf.SerieName
                novoDado.TotalField = CInt(graf.Value)
                newTab.DadosDoGrafico.Add(novoDado)
            Next
            lSubTabCarac.Add(newTab)
        Next
        Dim rpt As New EB206_CaracterizacaoDaTurmaComGraficos(cons)
        rpt.setToSubTabelaCaracterizacaoDaTurma(lSubTabCarac)
        Return rpt
    End Function

    ''' <summary>
    ''' Counts one answer list into a chart-and-table pair. With intervalo set, each answer is a
    ''' pair of numeric bounds instead of a set of options.
    ''' </summary>
    Private Sub GraficoGenerico(lOps As List(Of String), titulo As String, circular As Boolean, Optional intervalo As Boolean = False)
        ' Students without an entry count as unanswered. Add extends the caller's own list. A list
        ' longer than alunos is left as is, because the loop does not run for a negative
        ' difference.
        If lOps.Count <> alunos.Count Then
            Dim dif = alunos.Count - lOps.Count
            For index = 1 To dif
                lOps.Add("")
            Next
        End If
        ' Parsing happens only when some answer exists. A fully blank list stays as blanks and
        ' becomes one "Sem resposta" group at 100%.
        If lOps.Any(Function(x) Not String.IsNullOrEmpty(x)) Then
            Dim intList As New List(Of Tuple(Of Integer, Integer))
            Dim listAux As New List(Of String)
            Dim cNulos As Integer = 0
            For Each opcao As String In lOps
                ' Each answer is expected to be a JSON array of strings. Any other value is
                ' counted as unanswered.
                If Utils.EJson(opcao) Then
                    Dim eJson = opcao.FromJson(Of List(Of String))()
                    If intervalo Then
                        ' Only the first and last elements are used, as the interval's lower and
                        ' upper bounds.
                        intList.Add(New Tuple(Of Integer, Integer)(CInt(eJson.First), CInt(eJson.Last)))
                    Else
                        ' Multi-select options are flattened into one list, so the later
                        ' denominator counts options, not students. For example, two students
                        ' choosing two options each give 4 entries of 25% each.
                        listAux.AddRange(eJson)
                    End If
                Else
                    cNulos += 1
                End If
            Next
            If intervalo Then
                ' Intervals are ordered by lower bound and labelled with Tuple.ToString, which
                ' gives "(a, b)".
                lOps = intList.OrderBy(Function(x) x.Item1).Select(Function(x) x.ToString).ToList()
            Else
                lOps = listAux
            End If
            ' Unanswered students are added back as blanks so that they form the "Sem resposta"
            ' group.
            For index = 1 To cNulos
                lOps.Add("")
            Next
        End If


        Dim newGraf As New GraficoETabela
        newGraf.Circular = circular
        newGraf.Titulo = titulo
        newGraf.Intervalos = intervalo
        Dim lgraf = lOps.GroupBy(Function(x) x).OrderBy(Function(x) x.Key).ToList

        If intervalo Then
            ' Grouping without OrderBy keeps the order of first occurrence, which is already the
            ' lower-bound order. Sorting the labels as text would misplace multi-digit bounds.
            lgraf = lOps.GroupBy(Function(x) x).ToList
        End If

        For Each opGrupo As IGrouping(Of String, String) In lgraf
            Dim nomeGrupo As String = If(String.IsNullOrEmpty(opGrupo.Key), "Sem resposta", opGrupo.Key)
            Dim quantidade As Integer = opGrupo.Count
            ' Percent of all entries, rounded to one decimal. For example, 3 of 24 gives 12.5.
            Dim percentagem As Double = Math.Round((quantidade * 100) / lOps.Count, 1)

            newGraf.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = nomeGrupo, .SerieName = nomeGrupo, .Value = quantidade})
            newGraf.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = nomeGrupo, .Valor = quantidade, .Percentagem = percentagem})
        Next
        ' Any earlier entry with the same title is replaced.
        dGraficos(titulo) = newGraf
    End Sub

    ''' <summary>
    ''' Variant with separate answer lists for the table and the chart. Both lists are padded to the
    ''' number of students and parsed the same way. Intervalos stays at its default.
    ''' </summary>
    Private Sub GraficoGenerico(lOpsTable As List(Of String), lOpsGraph As List(Of String), titulo As String, circular As Boolean)
        If lOpsTable.Count <> alunos.Count Then
            Dim dif = alunos.Count - lOpsTable.Count
            For index = 1 To dif
                lOpsTable.Add("")
            Next
        End If

        If lOpsGraph.Count <> alunos.Count Then
            Dim dif = alunos.Count - lOpsGraph.Count
            For index = 1 To dif
                lOpsGraph.Add("")
            Next
        End If

        ' Unlike the other overload, non-JSON entries are dropped here rather than counted as "Sem
        ' resposta", which shrinks the denominator.
        If lOpsTable.Any(Function(x) Not String.IsNullOrEmpty(x)) Then
            Dim listAux As New List(Of String)
            For Each opcao As String In lOpsTable
                If Utils.EJson(opcao) Then

                    listAux.AddRange(opcao.FromJson(Of List(Of String))())
                End If
            Next
            lOpsTable = listAux
        End If

        If lOpsGraph.Any(Function(x) Not String.IsNullOrEmpty(x)) Then
            Dim listAux As New List(Of String)
            For Each opcao As String In lOpsGraph
                If Utils.EJson(opcao) Then

                    listAux.AddRange(opcao.FromJson(Of List(Of String))())
                End If
            Next
            lOpsGraph = listAux
        End If

        Dim newGraf As New GraficoETabela
        newGraf.Circular = circular
        newGraf.Titulo = titulo

        ' The table rows are sorted alphabetically by answer.
        For Each opGrupo As IGrouping(Of String, String) In lOpsTable.GroupBy(Function(x) x).OrderBy(Function(x) x.Key)
            Dim nomeGrupo As String = If(String.IsNullOrEmpty(opGrupo.Key), "Sem resposta", opGrupo.Key)
            Dim quantidade As Integer = opGrupo.Count
            Dim percentagem As Double = Math.Round((quantidade * 100) / lOpsTable.Count, 1)

            newGraf.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = nomeGrupo, .Valor = quantidade, .Percentagem = percentagem})
        Next

        ' The chart rows keep the order in which each answer first appears, not an alphabetical
        ' one.
        For Each opGrupo As IGrouping(Of String, String) In lOpsGraph.GroupBy(Function(x) x)
            Dim nomeGrupo As String = If(String.IsNullOrEmpty(opGrupo.Key), "Sem resposta", opGrupo.Key)
            Dim quantidade As Integer = opGrupo.Count
            Dim percentagem As Double = Math.Round((quantidade * 100) / lOpsGraph.Count, 1)

            newGraf.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = nomeGrupo, .SerieName = nomeGrupo, .Value = quantidade})
        Next
        ' Any earlier entry with the same title is replaced.
        dGraficos(titulo) = newGraf
    End Sub
End Class
