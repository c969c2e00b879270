' Builds chart-and-table summaries of the class's alunos list, one method per survey topic,
' covering the student's own answers and the father's data. Each method creates a GraficoETabela,
' fills DSGrafico with chart slices and DSTabela with rows of count and percentage, then stores it
' in dGraficos under its GraphType key. The methods share state only through alunos and dGraficos.
' Yes/no topics count the True and False groups. The father's coded topics load their designations
' from the MISI tables with one query per topic. The age topic splits ages into at most ten
' ranges.
Imports InovarDal
Imports SubSonic
Imports InovarMais.Core.Extensions.Collections

Partial Public Class GraficosCaracterizacaoXService
#Region "Aluno"

    ''' <summary>
    ''' e.g.: Sim
    '''           Não
    ''' </summary>
    ''' <remarks></remarks>
    ''' <fk_topico>7</fk_topico>
    Private Sub Aluno_Ensino_articulado(ByVal titulo As String)
        ' Students with no Ensino_articulado value are left out entirely; when none has one, the
        ' method returns before building anything, so this topic gets no dGraficos entry.
        If alunos.Any(Function(al) al.Ensino_articulado.HasValue) = False Then Exit Sub
        Dim lalunos = alunos.FindAll(Function(al) al.Ensino_articulado.HasValue)

        Dim gt1 = New GraficoETabela
        gt1.Circular = True
        gt1.Titulo = titulo

        Dim ig = lalunos.GroupBy(Function(al) al.Ensino_articulado.Value)
        Dim g_sim = ig.FirstOrDefault(Function(p) p.Key = True)
        Dim g_nao = ig.FirstOrDefault(Function(p) p.Key = False)

        Dim nrsim = If(g_sim Is Nothing, 0, g_sim.Count)
        Dim nrnao = If(g_nao Is Nothing, 0, g_nao.Count)

        ' Shares are of the students who answered, not of the whole class: 3 True and 1 False
        ' among 4 give 75.0 and 25.0. Math.Round rounds midpoints to even by default, so 12.25
        ' becomes 12.2.
        Dim persim = Math.Round(nrsim * 100 / lalunos.Count, 1)
        Dim pernao = Math.Round(nrnao * 100 / lalunos.Count, 1)

        gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = "Sim", .SerieName = "Sim", .Value = nrsim})
        gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = "Não", .SerieName = "Não", .Value = nrnao})

        gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = "Sim", .Valor = nrsim, .Percentagem = persim})
        gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = "Nao", .Valor = nrnao, .Percentagem = pernao})

        dGraficos(GraphType.Aluno_Ensino_articulado) = gt1
    End Sub

    ''' <summary>
    ''' e.g.: Com NEE 18 81.8%
    '''           Sem NEE 4 18.2%
    ''' </summary>
    ''' <remarks></remarks>
    ''' <pk_tematica>3</pk_tematica>
    ''' <fk_topico>8</fk_topico>
    ''' <respostasCertas>Sim</respostasCertas>
    ''' <respostasErradas>Não</respostasErradas>
    Private Sub Aluno_NEE(ByVal titulo As String)
        Dim gt1 = New GraficoETabela
        gt1.Circular = True
        gt1.Titulo = titulo

        ' Unlike Ensino articulado, every student is grouped here, so the denominator below is the
        ' whole alunos list.
        Dim ig = alunos.GroupBy(Function(al) al.Tem_necessidades_especiais)
        Dim g_com_nee = ig.FirstOrDefault(Function(p) p.Key = True)
        Dim g_sem_nee = ig.FirstOrDefault(Function(p) p.Key = False)

        ' FirstOrDefault yields Nothing when no student falls in that group, so the count falls
        ' back to 0 and both rows are always emitted.
        Dim nrcom = If(g_com_nee Is Nothing, 0, g_com_nee.Count)
        Dim nrsem = If(g_sem_nee Is Nothing, 0, g_sem_nee.Count)

        ' For example, 18 with and 4 without out of 22 give 81.8 and 18.2.
        Dim percom = Math.Round(nrcom * 100 / alunos.Count, 1)
        Dim persem = Math.Round(nrsem * 100 / alunos.Count, 1)

        gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = "Sim", .SerieName = "Sim", .Value = nrcom})
        gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = "Não", .SerieName = "Não", .Value = nrsem}) ' Não Confundir com NAo - Nao Definido

        gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = "Sim", .Valor = nrcom, .Percentagem = percom})
        gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = "Nao", .Valor = nrsem, .Percentagem = persem})

        dGraficos(GraphType.Aluno_NEE) = gt1
    End Sub

    ''' <summary>
    ''' e.g.: Matriculado PLNM 22 100%
    '''           Não matriculado PLNM 0 0%
    '''           Sim 8 100%
    '''           Não 0 0%
    ''' </summary>
    ''' <remarks></remarks>
    ''' <pk_tematica>3</pk_tematica>
    ''' <fk_topico>9</fk_topico>
    ''' <respostasCertas>Sim</respostasCertas>
    ''' <respostasErradas>Não</respostasErradas>
    Private Sub Aluno_PLNM(ByVal lRespostas As List(Of String), ByVal titulo As String)
        ' The chart and the table measure different things. The chart splits alunos into enrolled
        ' and not enrolled using GetAlunosMatriculadosAPLNM. The table counts the yes/no answers
        ' passed in lRespostas.
        Dim lMatriculadosPLNM = GetAlunosMatriculadosAPLNM()
        Dim gt1 = New GraficoETabela
        gt1.Circular = True
        gt1.Titulo = titulo

        Dim nrMatriculadosPLNM = lMatriculadosPLNM.Count 'Matriculados
        gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.SerieName = "Matriculado PLNM",
                                                             .FieldName = "Matriculado PLNM",
                                                             .Value = nrMatriculadosPLNM})
        ' The second slice is the remainder, so the two slices always sum to alunos.Count.
        Dim nrNaoMatriculadosPLNM = alunos.Count - lMatriculadosPLNM.Count
        gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.SerieName = "Não matriculado PLNM",
                                                             .FieldName = "Não matriculado PLNM",
                                                             .Value = nrNaoMatriculadosPLNM})

        ' Boolean.Parse accepts only True or False, ignoring case and surrounding blanks; any
        ' other string in lRespostas throws FormatException, so callers must pass only such
        ' values.
        Dim nrAlunosSim = lRespostas.Where(Function(r) Boolean.Parse(r) = True).Count
        Dim nrAlunosNao = lRespostas.Where(Function(r) Boolean.Parse(r) = False).Count

        ' The shares are of the answers in lRespostas, not of the class; with no answers both are 0.
        Dim percom = Math.Round(nrAlunosSim * 100 / Math.Max(nrAlunosSim + nrAlunosNao, 1), 1)
        Dim persem = Math.Round(nrAlunosNao * 100 / Math.Max(nrAlunosSim + nrAlunosNao, 1), 1)

        gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = "Sim",
                                                           .Valor = nrAlunosSim,
                                                           .Percentagem = percom})
        gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = "Não",
                                                           .Valor = nrAlunosNao,
                                                           .Percentagem = persem})
        dGraficos(GraphType.Aluno_PLNM) = gt1
    End Sub
    ''' <summary>
    ''' e.g.: Sim 12 92.3%
    '''           Não 1 7.7%
    ''' </summary>
    ''' <remarks></remarks>
    ''' <pk_tematica>3</pk_tematica>
    ''' <fk_topico>11</fk_topico>
    ''' <respostasCertas>Sim</respostasCertas>
    ''' <respostasErradas>Não</respostasErradas>
    Private Sub Aluno_Tens_computador_em_casa(ByVal titulo As String)

        Dim gt1 = New GraficoETabela
        gt1.Circular = True
        gt1.Titulo = titulo

        ' The table and the chart are both built from Tem_pc.
        Dim ig = alunos.GroupBy(Function(al) al.Tem_pc)

        Dim g_sim = ig.FirstOrDefault(Function(p) p.Key = True)
        Dim g_nao = ig.FirstOrDefault(Function(p) p.Key = False)

        Dim nrsim = If(g_sim Is Nothing, 0, g_sim.Count)
        Dim nrnao = If(g_nao Is Nothing, 0, g_nao.Count)

        ' As with NEE the denominator is every student, e.g. 12 True and 1 False give 92.3 and
        ' 7.7.
        Dim persim = Math.Round(nrsim * 100 / alunos.Count, 1)
        Dim pernao = Math.Round(nrnao * 100 / alunos.Count, 1)

        gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = "Sim", .Valor = nrsim, .Percentagem = persim})
        gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = "Nao", .Valor = nrnao, .Percentagem = pernao})

        gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = "Sim", .SerieName = "Sim", .Value = nrsim})
        gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = "Não", .SerieName = "Não", .Value = nrnao})

        dGraficos(GraphType.Aluno_Tens_computador_em_casa) = gt1

    End Sub
    ''' <summary>
    ''' e.g.: Também estrangeira 18 81.8%
    '''           Portuguesa 4 18.2%
    '''           PALOP 0 0%
    '''           Adotante Portuguesa 0 0%
    '''           UE 0 0%
    '''           Não Definido 0 0%
    ''' </summary>
    ''' <remarks></remarks>
    ''' <pk_tematica>0</pk_tematica>
    ''' <fk_topico>30</fk_topico>
    Private Sub Pai_Nacionalidade(ByVal titulo As String)
        Dim gt1 = New GraficoETabela
        gt1.Circular = True
        gt1.Titulo = titulo
        ' The distinct codes feed a single In query, so the designations for every nationality
        ' present are loaded at once instead of one lookup per group.
        Dim lnacionalidades = (From p In alunos Select p.FK_Nacionalidade_Pai).Distinct

        Dim dnacionalidades = New DALMISI.Nacionalidade_MisiCollection().Where(DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, Comparison.In, lnacionalidades).Load.ToDictionary(Function(c) c.Pk_NacionalidadeMISI, Function(p) p.DESIGNACAO)
        ' GroupBy yields groups in order of first appearance in alunos, and only codes that occur
        ' get a slice and row, so no zero-count entries are produced; each share is over all
        ' alunos, so the rows total 100 up to rounding.
        For Each gp In alunos.GroupBy(Function(p) p.FK_Nacionalidade_Pai)
            Dim idnacionalidade = gp.Key
            Dim nr = gp.Count
            Dim per = Math.Round(nr * 100 / alunos.Count, 1)

            ' The same Try lookup supplies the chart field, the series and the table designation,
            ' so all three carry the same label.
            gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = dnacionalidades.Try(idnacionalidade), .SerieName = dnacionalidades.Try(idnacionalidade), .Value = nr})
            gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = dnacionalidades.Try(idnacionalidade), .Valor = nr, .Percentagem = per})
        Next

        dGraficos(GraphType.Pai_Nacionalidade) = gt1
    End Sub


    ''' <summary>
    ''' e.g.: Ensino Secundario 9 40.9%
    '''           Não tem habilitações 3 13.6%
    '''           1º Ciclo 1 4.5%
    '''           3º Ciclo 5 22.7%
    '''           Curso Médio 4 18.2%
    '''           2º Ciclo Básico 0 0%
    ''' </summary>
    ''' <remarks></remarks>
    ''' <pk_tematica>0</pk_tematica>
    ''' <fk_topico>31</fk_topico>
    Private Sub Pai_Form_Academica(ByVal titulo As String)

        Dim gt1 = New GraficoETabela
        gt1.Circular = True
        gt1.Titulo = titulo
        Dim Lfa = (From p In alunos Select p.Form_academica_Pai).Distinct

        ' Same pattern as the nationality chart: one In query turns the distinct codes into a
        ' code-to-designation dictionary for the loop below.
        Dim dfa = New DALMISI.FormacaoAcademica_MisiCollection().Where(DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, Comparison.In, Lfa).Load.ToDictionary(Function(c) c.Pk_FormacaoAcademicaMISI, Function(p) p.DESIGNACAO)
        For Each gp In alunos.GroupBy(Function(p) p.Form_academica_Pai)
            Dim idFormAcad = gp.Key
            Dim nr = gp.Count
            Dim per = Math.Round(nr * 100 / alunos.Count, 1)

            gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = dfa.Try(idFormAcad), .SerieName = dfa.Try(idFormAcad), .Value = nr})
            gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = dfa.Try(idFormAcad), .Valor = nr, .Percentagem = per})
        Next

        dGraficos(GraphType.Pai_Form_Academica) = gt1
    End Sub

    ''' <summary>
    ''' e.g.: A executar um trabalho remunerado 14 63.6%
    '''           Desempregado e à procura do 1º emprego 8 36.4%
    '''           Desempregado, mas já trabalhou 0 0%
    '''           Reformado 0 0%
    '''           Dona de casa 0 0%
    '''           Doméstica 0 0%
    '''           Estudante 0 0%
    ''' </summary>
    ''' <remarks></remarks>
    ''' <pk_tematica>0</pk_tematica>
    ''' <fk_topico>32</fk_topico>
    Private Sub Pai_Sit_Emprego(ByVal titulo As String)
        Dim gt1 = New GraficoETabela
        gt1.Circular = True
        gt1.Titulo = titulo

        Dim lSE = (From p In alunos Select p.SituacaoEmprego_Pai).Distinct
        ' Codes are resolved to designations in one query, as for nationality and education.
        Dim dSE = New DALMISI.SituacaoEmprego_MisiCollection().Where(DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, Comparison.In, lSE).Load.ToDictionary(Function(c) c.Pk_SituacaoEmpregoMISI, Function(p) p.DESIGNACAO)

        For Each gp In alunos.GroupBy(Function(p) p.SituacaoEmprego_Pai)
            Dim idSE = gp.Key
            Dim nr = gp.Count
            ' For example, 14 and 8 out of 22 give 63.6 and 36.4.
            Dim per = Math.Round(nr * 100 / alunos.Count, 1)

            gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = dSE.Try(idSE), .SerieName = dSE.Try(idSE), .Value = nr})
            gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = dSE.Try(idSE), .Valor = nr, .Percentagem = per})
        Next

        dGraficos(GraphType.Pai_Sit_Emprego) = gt1

    End Sub

    ''' <summary>
    ''' e.g.: Entre os 35 e 44 anos 2 9.1%
    '''           Com menos de 35 anos 8 36.4%
    '''           Com 44 anos ou mais 12 54.5%
    ''' </summary>
    ''' <remarks></remarks>
    ''' <pk_tematica>0</pk_tematica>
    ''' <fk_topico>33</fk_topico>
    Private Sub Pai_Idade(ByVal titulo As String)

        Dim gt1 = New GraficoETabela ' uso o grafico e tabela, mas só quero a tabela, 
        ' Circular is not set here, unlike the other charts.
        gt1.Titulo = titulo

        ' A father's age of 0 is treated as missing and left out of the ranges.
        Dim aluns = alunos.FindAll(Function(e) e.Idade_pai <> 0)

        Dim idades = (From p In aluns Select p.Idade_pai)
        ' With no known ages there is nothing to bucket, so the method returns and stores no
        ' Pai_Idade entry.
        If idades.Any = False Then Exit Sub
        Dim minIdade = idades.Min
        ' One is added to the maximum because each range excludes its upper end; without it the
        ' oldest father would fall outside every range.
        Dim maxIdade = idades.Max + 1
        Dim numdel = 10
        ' Bucket width is the age span over ten, rounded up and at least 2, so ten buckets always
        ' reach maxIdade. E.g. ages 30 to 52: maxIdade 53, span 23, width 3, giving [30, 33[ …
        ' [48, 51[ and a last [51, 53[.
        Dim med = Math.Ceiling((maxIdade - minIdade) / numdel)
        ' The floor of 2 matters for narrow spans. Ages 40 and 41 give maxIdade 42 and a computed
        ' width of 1, which is raised to 2. The loop then makes the single range [40, 42[ and
        ' stops, because the next start equals maxIdade.
        If med < 2 Then med = 2
        ' Keys are range starts and values their exclusive ends; the ranges run contiguously from
        ' minIdade to maxIdade, so each known age lands in exactly one.
        Dim dintervalos = New Dictionary(Of Integer, Integer)
        Dim inicio = minIdade

        For i = 1 To numdel
            Dim it = inicio + med
            ' The last bucket is cut short at maxIdade instead of running past it, and is skipped if
            ' it would be empty.
            If it > maxIdade Then
                If maxIdade <> inicio Then dintervalos(inicio) = maxIdade
                Exit For
            End If
            dintervalos(inicio) = it
            inicio += med
        Next
        For Each interv In dintervalos
            Dim v1 = interv.Key
            Dim v2 = interv.Value
            ' The count uses the same half-open test that the [a, b[ label shows.
            Dim nr = idades.Count(Function(e) e >= v1 AndAlso e < v2)
            Dim nome = "[" + v1.ToString + ", " + v2.ToString + "["
            ' The share is over all alunos, including fathers with age 0 whom no range counts, so
            ' the rows may total less than 100.
            Dim per = Math.Round(nr * 100 / alunos.Count, 1)
            gt1.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = nome, .Valor = nr, .Percentagem = per})
            gt1.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = nome, .SerieName = nome, .Value = nr})
        Next

        dGraficos(GraphType.Pai_Idade) = gt1
    End Sub
#End Region

End Class
