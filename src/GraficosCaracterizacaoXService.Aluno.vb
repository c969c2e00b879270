' Builds the student-profile charts for a class. The methods read the shared `alunos` collection,
' or lookups derived from it, and each fills one `GraficoETabela`: `DSGrafico` holds chart points
' and `DSTabela` holds table rows with a count and a percentage rounded to one decimal. Each
' result is stored in `dGraficos` under its own `GraphType` key, replacing any earlier entry, so
' the methods are independent and can run in any order. Several methods return early when `alunos`
' is empty and then leave no entry in `dGraficos`.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports MilaLia.Reporting
Imports Caracterizacao.Load.XRegularLoader
Imports Caracterizacao.Save
Imports LorroTix
Imports LorroTix.DALIDENT
Imports LorroTix.DALMISI
Imports Caracterizacao
Imports MilaLia.Core
Imports SubSonic

Partial Public Class GraficosCaracterizacaoXService

#Region "RegularLoader"

    ''' <summary>
    ''' Charts the previous school year (`anoLetivo - 1`). The table has one row per number of
    ''' failed grades, and the chart has one bar per discipline showing how many students failed it.
    ''' </summary>
    Private Sub Aluno_Num_de_negativas_no_ano_anterior(anoLetivo As Integer, titulo As String)
        If Not alunos.Any Then
            Return
        End If

        ' Maps student id to that student's count of failed grades. Both lookups come from the
        ' same ids and year, so their keys describe the same students.
        Dim dNegativasNoAnoAnterior As Dictionary(Of Integer, Integer) = Caracterizacao.Load.NotasDoRegularLoader.GetNegativas(alunos.Select(Function(j) j.PK_IdentAluno), anoLetivo - 1)
        Dim dDisciplinas As Dictionary(Of Integer, List(Of String)) = Caracterizacao.Load.NotasDoRegularLoader.DaDisciplinasComNegativas(alunos.Select(Function(j) j.PK_IdentAluno), anoLetivo - 1)

        Dim grafico As New GraficoETabela
        grafico.Circular = True
        grafico.Titulo = titulo

        For i As Integer = 0 To dNegativasNoAnoAnterior.Values.Max
            ' `ii` is a per-iteration copy used inside the lambdas below.
            Dim ii As Integer = i
            Dim numAlunos As Integer = dNegativasNoAnoAnterior.Where(Function(j) j.Value = ii).Count

            ' Students missing from the dictionary are counted in bucket 0. For example, with
            ' students 1, 2, 3 and 4 and a dictionary of `{1:2, 2:1, 3:0}`, bucket 0 gets one
            ' student from the dictionary plus student 4, giving 2.
            If ii = 0 Then
                Dim numAlunosSemNegativas As Integer = (alunos.Select(Function(j) j.PK_IdentAluno).Except(dNegativasNoAnoAnterior.Select(Function(j) j.Key)).Count)
                numAlunos += numAlunosSemNegativas
            End If

            ' Counts with no students produce no table row, so gaps such as "no one with exactly
            ' 1" are skipped.
            If numAlunos = 0 Then
                Continue For
            End If

            ' The denominator is the number of dictionary entries, not `alunos.Count`.
            Dim percentagem As Double = Math.Round(numAlunos * 100 / dNegativasNoAnoAnterior.Count, 1)

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = ii,
                                 .Valor = numAlunos,
                                 .Percentagem = percentagem})
        Next


        ' Each distinct discipline name across all students becomes one chart point. The
        ' `percentagem` computed here is not written into the chart item.
        For Each disciplina As String In dDisciplinas.SelectMany(Function(j) j.Value).Distinct
            ' Counts students whose failed-discipline list contains this discipline, so one
            ' student can add to several disciplines.
            Dim numAlunos As Integer = dDisciplinas.Where(Function(j) j.Value.Contains(disciplina)).Count
            Dim percentagem As Double = Math.Round(numAlunos * 100 / dDisciplinas.Count, 1)

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = disciplina, .SerieName = disciplina, .Value = numAlunos})

        Next

        dGraficos(GraphType.Aluno_Num_de_negativas_no_ano_anterior) = grafico
    End Sub

    ''' <summary>
    ''' Splits students into retained ("Sim") or not ("Não") in school year `idAno`, using the
    ''' per-student year lists from `GetRetencaoNoAno`.
    ''' </summary>
    Private Sub Aluno_Retencoes_no_ano_de_escolaridade_atual(idAno As Integer, anoLetivo As Integer, titulo As String)
        If Not alunos.Any Then
            Return
        End If

        Dim dRetencoes As Dictionary(Of Integer, List(Of Integer)) = GetRetencaoNoAno(anoLetivo)

        Dim grafico As New GraficoETabela
        grafico.Circular = True
        grafico.Titulo = titulo

        Dim numAlunosRetidos As Integer = 0
        Dim numAlunosNaoRetidos As Integer = 0
        For Each aluno As Aluno In alunos
            If dRetencoes.ContainsKey(aluno.PK_IdentAluno) Then
                ' A student counts as retained when `idAno` appears at least twice in their list.
                ' For example, `[7, 7]` gives `2 - 1 = 1`, which is greater than 0, so retained,
                ' while a single 7 is not.
                If dRetencoes(aluno.PK_IdentAluno).Where(Function(j) j = idAno).Count - 1 > 0 Then
                    numAlunosRetidos += 1

                    Continue For
                Else
                    numAlunosNaoRetidos += 1
                End If
            Else
                numAlunosNaoRetidos += 1
            End If
        Next
        ' Both percentages share `alunos.Count`, and every student falls into exactly one branch,
        ' so the two rows sum to about 100.
        Dim percentagemRetidos As Double = Math.Round(numAlunosRetidos * 100 / alunos.Count, 1)
        Dim percentagemNaoRetidos As Double = Math.Round(numAlunosNaoRetidos * 100 / alunos.Count, 1)

        grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = "Sim", .SerieName = "Sim", .Value = numAlunosRetidos})
        grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = "Não", .SerieName = "Não", .Value = numAlunosNaoRetidos})

        grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                             .Designacao = "Sim",
                             .Valor = numAlunosRetidos,
                             .Percentagem = percentagemRetidos})
        grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                             .Designacao = "Não",
                             .Valor = numAlunosNaoRetidos,
                             .Percentagem = percentagemNaoRetidos})

        dGraficos(GraphType.Aluno_Retencoes_no_ano_de_escolaridade_atual) = grafico
    End Sub

    ''' <summary>
    ''' One chart point and table row per retention count from 0 up to the highest count, including
    ''' counts that no student has.
    ''' </summary>
    Private Sub Aluno_Num_de_retencoes(titulo As String)
        If Not alunos.Any Then
            Return
        End If

        Dim dRetencoes As Dictionary(Of Integer, Integer) = GetRetencoes()

        Dim grafico As New GraficoETabela
        grafico.Circular = False
        grafico.Titulo = titulo

        For i As Integer = 0 To dRetencoes.Values.Max
            Dim ii As Integer = i

            ' Only students present in the `GetRetencoes` dictionary are counted, even in bucket
            ' 0, while the percentage divides by all students.
            Dim numAlunos As Integer = dRetencoes.Where(Function(j) j.Value = ii).Count
            Dim percentagem As Double = Math.Round(numAlunos * 100 / alunos.Count, 1)

            Dim chave As String = ii.ToString
            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = chave, .SerieName = chave, .Value = numAlunos})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = chave,
                                 .Valor = numAlunos,
                                 .Percentagem = percentagem})
        Next

        dGraficos(GraphType.Aluno_Num_de_retencoes) = grafico
    End Sub

    ''' <summary>
    ''' Counts, for each school year in which someone was retained, how many students were retained
    ''' there, labelled with the year's name.
    ''' </summary>
    Private Sub Aluno_Ano_de_escolaridade_das_retencoes(titulo As String)
        If Not alunos.Any Then
            Return
        End If

        Dim dRetencoes As Dictionary(Of Integer, List(Of Integer)) = GetAnosRetencoes()

        Dim grafico As New GraficoETabela
        grafico.Circular = False
        grafico.Titulo = titulo

        Dim idsAno As IEnumerable(Of Integer) = dRetencoes.Values.SelectMany(Function(j) j).Distinct
        ' Loads names only for the ids actually present, in one `IN` query. The indexer at the
        ' lookup below needs every id to have a row here.
        Dim dNomesAnoEscolar As Dictionary(Of Integer, String) = (New NomeAnoEscolarCollection).Where(NomeAnoEscolar.Columns.Pk_NomeAnoEscolar, SubSonic.Comparison.In, idsAno).Load.ToDictionary(Function(j) j.Pk_NomeAnoEscolar, Function(j) j.Nome)

        For Each idAno As Integer In idsAno
            ' A student retained in two different years counts in both rows, so the percentages
            ' can add up to more than 100.
            Dim numAlunos As Integer = dRetencoes.Where(Function(j) j.Value.Contains(idAno)).Count
            Dim percentagem As Double = Math.Round(numAlunos * 100 / alunos.Count, 1)

            Dim chave As String = dNomesAnoEscolar(idAno)
            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = chave, .SerieName = chave, .Value = numAlunos})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = chave,
                                 .Valor = numAlunos,
                                 .Percentagem = percentagem})
        Next

        dGraficos(GraphType.Aluno_Ano_de_escolaridade_das_retencoes) = grafico
    End Sub

#End Region

#Region "IdentAluno"

    ''' <summary>
    ''' With no students the grouping is empty, so the chart stays empty and no division happens.
    ''' </summary>
    Private Sub Aluno_Genero(titulo As String)
        Dim grafico = New GraficoETabela
        grafico.Circular = True
        grafico.Titulo = titulo

        For Each tGroup As IGrouping(Of String, Aluno) In alunos.GroupBy(Function(j) j.Genero)
            Dim genero As String = tGroup.Key
            Dim numAlunos As Integer = tGroup.Count
            Dim percentagem As Double = Math.Round(numAlunos * 100 / alunos.Count, 1)
            ' Only the exact key "M" becomes "Rapazes". Every other value, including null or
            ' empty, is labelled "Raparigas".
            Dim chave As String = If(genero = "M", "Rapazes", "Raparigas")

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = chave, .SerieName = chave, .Value = numAlunos})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = chave,
                                 .Valor = numAlunos,
                                 .Percentagem = percentagem})
        Next

        dGraficos(GraphType.Aluno_Genero) = grafico
    End Sub

    ''' <summary>
    ''' Groups students by nationality id and labels each group with that nationality's designation.
    ''' </summary>
    Private Sub Aluno_Nacionalidade(titulo As String)
        Dim grafico = New GraficoETabela
        grafico.Circular = True
        grafico.Titulo = titulo

        ' A null nationality becomes 0. The id set for the query and the grouping keys below use
        ' the same expression, so each group key was included in the lookup.
        Dim idsNacionalidade As IEnumerable(Of Integer) = alunos.Select(Function(j) j.NacionalidadeMisi.GetValueOrDefault()).Distinct
        Dim dNacionalidades As Dictionary(Of Integer, String) = (New Nacionalidade_MisiCollection).Where(Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, idsNacionalidade).Load.ToDictionary(Function(j) j.Pk_NacionalidadeMISI, Function(j) j.Designacao)

        For Each tGroup As IGrouping(Of Integer, Aluno) In alunos.GroupBy(Function(j) j.NacionalidadeMisi.GetValueOrDefault())
            Dim idNacionalidade As Integer = tGroup.Key
            Dim numAlunos As Integer = tGroup.Count
            Dim percentagem As Double = Math.Round(numAlunos * 100 / alunos.Count, 1)
            ' Throws if a nationality id, including 0 for students with none, has no row in
            ' `dNacionalidades`.
            Dim chave As String = dNacionalidades(idNacionalidade)

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = chave, .SerieName = chave, .Value = numAlunos})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = chave,
                                 .Valor = numAlunos,
                                 .Percentagem = percentagem})

        Next

        dGraficos(GraphType.Aluno_Nacionalidade) = grafico
    End Sub

    ''' <summary>
    ''' The age chart counts students per age, and the table lists minimum, maximum, mode and mean.
    ''' </summary>
    Private Sub Aluno_Idade(titulo As String, anoLetivo As Integer)
        ' Min, Max and Average need at least one student, so an empty class gets no age chart.
        If Not alunos.Any Then
            Return
        End If

        Dim grafico As New GraficoETabela
        grafico.Titulo = titulo
        grafico.EscondeColunaNumero = True
        grafico.EscondeTituloPercentagem = True

        'Calcula a média, minimo e máximo, e lista de idades
        Dim idades As IEnumerable(Of Integer) = alunos.Select(Function(j) anoLetivo - j.NASCIMENTO.Year())
        Dim idadeMinima As Integer = idades.Min
        Dim idadeMaxima As Integer = idades.Max
        Dim idadeMedia As Double = Math.Round(idades.Average, 1)
        ' The mode is the age with the most students. On a tie the order is stable, so the age met
        ' first in `alunos` wins; for example, ages 12, 13, 13, 12 give 12.
        Dim idadeModa As Decimal = Math.Round(idades.GroupBy(Function(j) j).OrderByDescending(Function(j) j.Count()).Select(Function(j) j.Key).FirstOrDefault, 1)

        For Each grupoIdades As IGrouping(Of Integer, Integer) In idades.GroupBy(Function(j) j).OrderBy(Function(j) j.Key)
            ' Ages are ordered ascending so the chart's x-axis runs from youngest to oldest.
            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = grupoIdades.Key, .SerieName = grupoIdades.Key, .Value = grupoIdades.Count})
        Next

        'Gere a tabela de medidas de dispersao e de tendência central
        grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                             .Designacao = "Mínimo",
                             .Percentagem = idadeMinima,
                             .Valor = idadeMinima})

        grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                             .Designacao = "Máximo",
                             .Percentagem = idadeMaxima,
                             .Valor = idadeMaxima})

        grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                             .Designacao = "Moda",
                             .Percentagem = idadeModa,
                             .Valor = idadeModa})

        grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                             .Designacao = "Média",
                             .Percentagem = idadeMedia,
                             .Valor = idadeMedia
                             })

        dGraficos(GraphType.Aluno_Idade) = grafico
    End Sub

    ''' <summary>
    ''' Groups students by `NumInternoEscalao` and gives each group one chart point and one table
    ''' row.
    ''' </summary>
    Private Sub Aluno_ASE(titulo As String)
        Dim grafico As New GraficoETabela
        grafico.Circular = True
        grafico.Titulo = titulo

        Dim groups As IEnumerable(Of IGrouping(Of String, Aluno)) = alunos.GroupBy(Function(j) j.NumInternoEscalao)

        For Each tGroup As IGrouping(Of String, Aluno) In groups
            Dim escalao As String = tGroup.Key
            Dim numAlunos As Integer = tGroup.Count
            Dim percentagem As Double = Math.Round(numAlunos * 100 / alunos.Count, 1)
            ' A null or empty key is relabelled "Sem escalão" only for display. The count and
            ' percentage were already taken from the group.
            If String.IsNullOrEmpty(escalao) Then
                escalao = "Sem escalão"
            End If

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = escalao, .SerieName = escalao, .Value = numAlunos})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = escalao,
                                 .Valor = numAlunos,
                                 .Percentagem = percentagem})
        Next

        dGraficos(GraphType.Aluno_ASE) = grafico
    End Sub

#End Region

End Class
