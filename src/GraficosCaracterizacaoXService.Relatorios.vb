' Builds per-question answer counts for a class characterization and turns them into Telerik
' reports. The GraficoGenerico overloads count one answer per student in alunos, show blanks as
' "Sem resposta", expand JSON lists with ServiceStack's FromJson, and store a GraficoETabela under
' its title in the shared dGraficos dictionary. ManageOutros then folds long answer lists into a
' single "Outras respostas" row. GenerateRpt and GenerateRptIsolado copy each entry's table rows
' and chart points into report Tabela objects, so they show dGraficos exactly as it stands when
' they are called.
Imports ServiceStack.Text

Partial Public Class GraficosCaracterizacaoXService
    Implements IGraficosCaracterizacaoX

    ''' <summary>
    ''' Shortens every entry in dGraficos in place, to at most 12 rows for circular charts and 10
    ''' otherwise, keeping the top rows and merging the rest into one "Outras respostas" row. Chart
    ''' points and table rows are trimmed separately with the same steps.
    ''' </summary>
    Private Sub ManageOutros()
        For Each it In dGraficos
            ' One slot is kept for the merged row, so a circular chart keeps 11 answers plus
            ' "Outras respostas".
            Dim maxC = If(it.Value.Circular, 12, 10)

            ' Interval entries keep the order they were built in. Other entries go largest first,
            ' so the Take below keeps the most frequent answers.
            If Not it.Value.Intervalo Then
                it.Value.DSGrafico = it.Value.DSGrafico.OrderByDescending(Function(x) x.Value).ToList
                it.Value.DSTabela = it.Value.DSTabela.OrderByDescending(Function(x) x.Valor).ToList
            End If

            Dim dGraficoOutras = it.Value.DSGrafico.FindAll(Function(f) f.Value > 0)
            Dim dTabelaOutras = it.Value.DSTabela.FindAll(Function(f) f.Valor > 0)

            ' Both flags are taken before any merge and look only at positive rows. The merged row
            ' added below therefore does not stop the sort by name, but an existing positive
            ' "Outras respostas" row does, leaving count order.
            Dim ordenaGraficoPorNome = Not dGraficoOutras.Any(Function(x) x.SerieName.Equals("Outras respostas")) AndAlso Not it.Value.Intervalo
            Dim ordenaTabelaPorNome = Not dTabelaOutras.Any(Function(x) x.Designacao.Equals("Outras respostas")) AndAlso Not it.Value.Intervalo

            ' Example: a circular chart with 15 rows keeps rows 1 to 11 and puts rows 12 to 15 in
            ' gResto. Kept rows with a count of zero also move, so the result has at most 12 rows.
            If it.Value.DSGrafico.Count > maxC Then
                Dim gDadosOutras = it.Value.DSGrafico.Take(maxC - 1).ToList
                ' The Take length equals everything left after Skip, so gResto is the whole tail.
                Dim gResto = it.Value.DSGrafico.Skip(maxC - 1).Take(it.Value.DSGrafico.Count - (maxC - 1)).ToList
                ' Among the kept rows, only answers with no count move into the merged row too;
                ' "Sim" and "Não" always stay.
                Dim gOutrasRespostas = gDadosOutras.FindAll(Function(f) f.Value = 0 AndAlso Not f.FieldName.Equals("Sim") AndAlso Not f.FieldName.Equals("Não"))

                If gOutrasRespostas.Any Then
                    gResto.AddRange(gOutrasRespostas)
                    gOutrasRespostas.ForEach(Sub(f) gDadosOutras.Remove(f))
                End If

                ' Count > maxC guarantees gResto is not empty, so the merged value always comes
                ' from at least one item.
                gDadosOutras.Add(New GraficoETabela.ItemGrafico With {.SerieName = "Outras respostas",
                                                                      .FieldName = "Outras respostas",
                                                                      .Value = gResto.Sum(Function(dd) dd.Value)})
                it.Value.DSGrafico = gDadosOutras
            End If

            ' This runs whether or not a merge happened, so the merged row takes its alphabetical
            ' place among the others.
            If ordenaGraficoPorNome Then
                it.Value.DSGrafico = it.Value.DSGrafico.OrderBy(Function(f) f.SerieName).ToList
            End If

            ' Same steps for the table rows. The merged percentage is the sum of already rounded
            ' percentages, for example 33.3 + 33.3 = 66.6.
            If it.Value.DSTabela.Count > maxC Then
                Dim tDadosOutras = it.Value.DSTabela.Take(maxC - 1).ToList
                Dim tResto = it.Value.DSTabela.Skip(maxC - 1).Take(it.Value.DSTabela.Count - (maxC - 1)).ToList
                Dim tOutrasRespostas = tDadosOutras.FindAll(Function(f) f.Valor = 0 AndAlso Not f.Designacao.Equals("Sim") AndAlso Not f.Designacao.Equals("Não"))

                If tOutrasRespostas.Any Then
                    tResto.AddRange(tOutrasRespostas)
                    tOutrasRespostas.ForEach(Sub(f) tDadosOutras.Remove(f))
                End If

                tDadosOutras.Add(New GraficoETabela.ItemTabela With {.Designacao = "Outras respostas",
                                                                     .Valor = tResto.Sum(Function(dd) dd.Valor),
                                                                     .Percentagem = tResto.Sum(Function(dd) dd.Percentagem)})

                it.Value.DSTabela = tDadosOutras
            End If

            If ordenaTabelaPorNome Then
                it.Value.DSTabela = it.Value.DSTabela.OrderBy(Function(f) f.Designacao).ToList
            End If
        Next
    End Sub


    ''' <summary>
    ''' Builds the class-plan variant: header fields go on the constructor, and each dGraficos entry
    ''' becomes one Tabela with its rows and chart points in their current order.
    ''' </summary>
    Public Function GenerateRpt(anoLetivo As String, DT As String, escola As String, turma As String, titulo As String) As Telerik.Reporting.Report Implements IGraficosCaracterizacaoX.GenerateRpt
        Dim construtor As New Relatorios.Alunos.EB205_PlanoTurma.Construtor

        construtor.AnoLetivo = anoLetivo
        construtor.DiretorTurma = DT
        construtor.NomeDaEscola = escola
        construtor.NomeDaTurma = turma

        Dim lTabelas = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela)

        For Each dGraf In dGraficos
            Dim t As New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela
            t.isGraficoBarras = Not dGraf.Value.Circular
            t.SuprimeColunaNumero = dGraf.Value.EscondeColunaNumero

            t.Titulo = dGraf.Value.Titulo
            t.TituloPercentagem = "%"

            If dGraf.Value.EscondeTituloPercentagem Then
                t.TituloPercentagem = ""
            End If

            t.LinhasDaTabela = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha)

            For Each leD In dGraf.Value.DSTabela
                Dim l = New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha
                l.Descricao = leD.Designacao
                ' CInt turns the stored count into the report's integer column. Counts set by
                ' GraficoGenerico are whole numbers.
                l.Numero = CInt(leD.Valor)
                l.Percentagem = leD.Percentagem
                t.LinhasDaTabela.Add(l)
            Next

            t.DadosDoGrafico = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados)

            For Each dg In dGraf.Value.DSGrafico
                Dim dd = New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados
                dd.FieldName = dg.FieldName
                dd.SerieName = dg.SerieName
                dd.TotalField = CInt(dg.Value)

                t.DadosDoGrafico.Add(dd)

            Next

            lTabelas.Add(t)
        Next

        ' The report gets the header and title first; the table list is attached afterwards.
        Dim rpt As New Relatorios.Alunos.Subreport_CaracterizacaoDaTurma(construtor, titulo)
        rpt.setToSubTabelaCaracterizacaoDaTurma(lTabelas)

        Return rpt
    End Function

    ''' <summary>
    ''' Maps dGraficos exactly as GenerateRpt does. It differs only in the header, which holds the
    ''' year and report id, in the report type, and in the multi-class mode switched on for the
    ''' given class once the tables are attached.
    ''' </summary>
    Public Function GenerateRptIsolado(anoLetivo As String, idRelatorio As String, turma As String) As Telerik.Reporting.Report Implements IGraficosCaracterizacaoX.GenerateRptIsolado
        Dim construtor As New Relatorios.Alunos.EB206_CaracterizacaoDaTurmaComGraficos.Construtor

        construtor.AnoLetivoTurma = anoLetivo
        construtor.IDRelatorio = idRelatorio

        Dim lTabelas = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela)

        For Each dGraf In dGraficos
            Dim t As New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela
            t.isGraficoBarras = Not dGraf.Value.Circular
            t.SuprimeColunaNumero = dGraf.Value.EscondeColunaNumero

            t.Titulo = dGraf.Value.Titulo
            t.TituloPercentagem = "%"

            If dGraf.Value.EscondeTituloPercentagem Then
                t.TituloPercentagem = ""
            End If

            t.LinhasDaTabela = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha)

            For Each leD In dGraf.Value.DSTabela
                Dim l = New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha
                l.Descricao = leD.Designacao
                l.Numero = CInt(leD.Valor)
                l.Percentagem = leD.Percentagem
                t.LinhasDaTabela.Add(l)
            Next

            t.DadosDoGrafico = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados)

            For Each dg In dGraf.Value.DSGrafico
                Dim dd = New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados
                dd.FieldName = dg.FieldName
                dd.SerieName = dg.SerieName
                dd.TotalField = CInt(dg.Value)

                t.DadosDoGrafico.Add(dd)

            Next

            lTabelas.Add(t)
        Next

        Dim rpt As New Relatorios.Alunos.EB206_CaracterizacaoDaTurmaComGraficos(construtor)
        rpt.setToSubTabelaCaracterizacaoDaTurma(lTabelas)

        rpt.AtivarModoComVariasTurmas(turma)

        Return rpt
    End Function

    ''' <summary>
    ''' Turns one answer per student into a chart and table for titulo. An empty list adds nothing,
    ''' and any earlier chart with this title is left in place.
    ''' </summary>
    Private Sub GraficoGenerico(lOps As List(Of String), titulo As String, circular As Boolean, Optional intervalo As Boolean = False)
        If Not lOps.Any Then
            Return
        Else
            ' Missing answers are appended as blanks to the caller's own list, up to alunos.Count.
            ' If the list is longer than that, the loop does not run.
            If Not lOps.Count = alunos.Count Then
                Dim qFaltantes = alunos.Count - lOps.Count
                For i As Integer = 1 To qFaltantes
                    lOps.Add("")
                Next
            End If

            ' JSON-list answers are expanded. Every non-JSON answer, blank or not, is replaced by
            ' one blank.
            If lOps.Any(Function(f) Caracterizacao.Helpers.Utils.EJson(f)) Then
                Dim intList = New List(Of Tuple(Of Integer, Integer))
                Dim ops = New List(Of String)
                Dim nNaoJson As Integer = 0

                For Each op In lOps
                    If Caracterizacao.Helpers.Utils.EJson(op) Then
                        Dim oL = op.FromJson(Of List(Of String))
                        If intervalo Then
                            ' An interval uses only the first and last elements, so ["3","7"]
                            ' becomes the label "3 / 7".
                            intList.Add(New Tuple(Of Integer, Integer)(CInt(oL.First), CInt(oL.Last)))
                        Else
                            ops.AddRange(oL)
                        End If
                    Else
                        nNaoJson += 1
                    End If
                Next

                If intervalo Then
                    ' Interval labels are ordered by their start number. The grouping below keeps
                    ' this order.
                    lOps = intList.OrderBy(Function(f) f.Item1).Select(Function(f) f.Item1 & " / " & f.Item2).ToList
                Else
                    lOps = ops
                End If

                ' Example: answers ["A","B"] and "x" give A, B and one blank. Percentages then
                ' divide by 3 options, not 2 students.
                For i As Integer = 1 To nNaoJson
                    lOps.Add("")
                Next

            End If

            Dim g = New GraficoETabela
            g.Circular = circular
            g.Titulo = titulo
            g.Intervalo = intervalo

            ' Plain answers are grouped in alphabetical order. For intervals this is redone,
            ' keeping the first-seen order, which is the sorted start order.
            Dim dPies = lOps.GroupBy(Function(op) op).OrderBy(Function(key) key.Key).ToList

            If intervalo Then
                dPies = lOps.GroupBy(Function(op) op).ToList
            End If

            For Each d In dPies
                Dim opAnalise = If(String.IsNullOrEmpty(d.Key), "Sem resposta", d.Key)
                Dim nOps = d.Count
                ' Example: 1 of 3 entries gives Math.Round(33.333.., 1) = 33.3.
                Dim percP As Double = Math.Round((nOps * 100) / lOps.Count, 1)

                g.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = opAnalise, .SerieName = opAnalise, .Value = nOps})
                g.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = opAnalise, .Valor = nOps, .Percentagem = percP})
            Next

            ' Any chart already stored under this title is replaced.
            dGraficos(titulo) = g
        End If

    End Sub

    ''' <summary>
    ''' Builds a chart whose table and graph come from separate answer lists. Each list is padded to
    ''' alunos.Count, and the chart is skipped only when both lists are empty.
    ''' </summary>
    Private Sub GraficoGenerico(lOpsTable As List(Of String), lOpsGraph As List(Of String), titulo As String, circular As Boolean)
        If Not lOpsTable.Any AndAlso Not lOpsGraph.Any Then
            Return
        Else
            If Not lOpsTable.Count = alunos.Count Then
                Dim qnVazios = alunos.Count - lOpsTable.Count
                For i As Integer = 1 To qnVazios
                    lOpsTable.Add("")
                Next
            End If

            If Not lOpsGraph.Count = alunos.Count Then
                Dim qnVazios = alunos.Count - lOpsGraph.Count
                For i As Integer = 1 To qnVazios
                    lOpsGraph.Add("")
                Next
            End If

            ' Unlike the other overload, non-JSON entries, blanks included, are dropped here
            ' rather than kept as blanks.
            If lOpsTable.Any(Function(f) Caracterizacao.Helpers.Utils.EJson(f)) Then
                Dim ops = New List(Of String)

                For Each op In lOpsTable
                    If Caracterizacao.Helpers.Utils.EJson(op) Then
                        ops.AddRange(op.FromJson(Of List(Of String)))
                    End If
                Next

                lOpsTable = ops
            End If

            If lOpsGraph.Any(Function(f) Caracterizacao.Helpers.Utils.EJson(f)) Then
                Dim ops = New List(Of String)

                For Each op In lOpsGraph
                    If Caracterizacao.Helpers.Utils.EJson(op) Then
                        ops.AddRange(op.FromJson(Of List(Of String)))
                    End If
                Next

                lOpsGraph = ops
            End If

            Dim g = New GraficoETabela
            g.Circular = circular
            g.Titulo = titulo

            ' Table rows are alphabetical, and percentages divide by the expanded table count.
            For Each d In lOpsTable.GroupBy(Function(op) op).OrderBy(Function(key) key.Key)
                Dim opAnalise = If(String.IsNullOrEmpty(d.Key), "Sem resposta", d.Key)
                Dim nOps = d.Count
                Dim percP As Double = Math.Round((nOps * 100) / lOpsTable.Count, 1)

                g.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = opAnalise, .Valor = nOps, .Percentagem = percP})
            Next

            ' Chart points keep first-seen order, so they may not line up with the table rows.
            For Each d In lOpsGraph.GroupBy(Function(op) op)
                Dim opAnalise = If(String.IsNullOrEmpty(d.Key), "Sem resposta", d.Key)
                Dim nOps = d.Count
                Dim percP As Double = Math.Round((nOps * 100) / lOpsGraph.Count, 1)

                g.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = opAnalise, .SerieName = opAnalise, .Value = nOps})
            Next

            ' Intervalo is not set here, and any chart already stored under this title is
            ' replaced.
            dGraficos(titulo) = g
        End If
    End Sub

End Class
