' Builds chart-and-table summaries of the students' mothers and education guardians from the
' shared `alunos` list and stores each one in the shared `dGraficos` dictionary under its own
' GraphType key. Each coded-attribute method gathers the distinct codes, loads their designations
' with one SubSonic IN query into a code-to-designation dictionary, groups the students by code,
' and adds one chart point and one table row per group. Each row carries the count and its
' percentage of all students. Mae_Idade instead splits computed ages into at most ten half-open
' intervals. The methods share no state beyond `alunos` and `dGraficos`, so they can run in any
' order once both are set.
Imports InovarDal.DALMISI
Imports InovarMais.Reporting.Core.Repositories
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Text
Imports PlanoDeTurma.Reports
Imports System.Linq
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Reporting.Core.ModelsMatriz

Partial Public Class GraficosCaracterizacaoXService

#Region "OS pais"
    ''' <summary>
    ''' Nacionalidade
    ''' </summary>
    Private Sub Mae_Nacionalidade(titulo As String)

        Dim grafico As New GraficoETabela With {.Circular = True,
                                                          .Titulo = titulo}

        ' Distinct keeps each code once in the IN list, so the lookup query returns only the
        ' designations these students use.
        Dim d = (From c In alunos Select c.f_NacionalidadeMae).Distinct
        ' Maps code to designation; any code with no lookup row is simply absent from this
        ' dictionary.
        Dim dados = New Nacionalidade_MisiCollection() _
         .Where(Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, d) _
         .Load() _
         .ToDictionary(Function(k) k.Pk_NacionalidadeMISI, Function(v) v.Designacao)


        ' One group per distinct code, including codes missing from the lookup; those rows get the
        ' Nothing fallback passed to Try as their label.
        For Each o In alunos.GroupBy(Function(a) a.f_NacionalidadeMae)
            Dim idx As Integer = o.Key
            Dim c = o.Count
            ' VB's / is floating division, so there is no integer truncation; e.g. 7 of 24
            ' students gives 29.1666… rounded to 29.2. The denominator is never zero here, because
            ' a group exists only when `alunos` has items.
            Dim p As Double = Math.Round(c * 100 / alunos.Count, 1)

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                                .FieldName = dados.Try(idx, Nothing),
                                                .SerieName = dados.Try(idx, Nothing),
                                                .Value = c})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = dados.Try(idx, Nothing),
                                 .Valor = c,
                                 .Percentagem = p})


        Next

        ' Overwrites any chart already stored under this key.
        dGraficos(GraphType.Mae_Nacionalidade) = grafico
    End Sub

    Private Sub Mae_Form_Academica(titulo As String)

        Dim grafico As New GraficoETabela With {.Circular = True,
                                                          .Titulo = titulo}

        ' Same pattern as Mae_Nacionalidade, keyed by the mother's academic-background code.
        Dim d = (From c In alunos Select c.f_FormacaoAcademicaMae).Distinct
        Dim dados = New FormacaoAcademica_MisiCollection() _
        .Where(FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, d) _
        .Load() _
        .ToDictionary(Function(k) k.Pk_FormacaoAcademicaMISI, Function(v) v.Designacao)


        For Each o In alunos.GroupBy(Function(a) a.f_FormacaoAcademicaMae)
            Dim idx As Integer = o.Key
            Dim c = o.Count
            Dim p As Double = Math.Round(c * 100 / alunos.Count, 1)

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                                .FieldName = dados.Try(idx, Nothing),
                                                .SerieName = dados.Try(idx, Nothing),
                                                .Value = c})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = dados.Try(idx, Nothing),
                                 .Valor = c,
                                 .Percentagem = p})


        Next

        ' Overwrites any chart already stored under this key.
        dGraficos(GraphType.Mae_Form_Academica) = grafico
    End Sub

    Private Sub Mae_Sit_Emprego(titulo As String)

        Dim grafico As New GraficoETabela With {.Circular = True,
                                                          .Titulo = titulo}

        ' Same pattern, keyed by the mother's employment-situation code.
        Dim d = (From c In alunos Select c.f_SituacaoEmpregoMae).Distinct
        Dim dados = New SituacaoEmprego_MisiCollection() _
             .Where(SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, d) _
             .Load() _
             .ToDictionary(Function(k) k.Pk_SituacaoEmpregoMISI, Function(v) v.Designacao)

        For Each o In alunos.GroupBy(Function(a) a.f_SituacaoEmpregoMae)
            Dim idx As Integer = o.Key
            Dim c = o.Count
            Dim p As Double = Math.Round(c * 100 / alunos.Count, 1)

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                                .FieldName = dados.Try(idx, Nothing),
                                                .SerieName = dados.Try(idx, Nothing),
                                                .Value = c})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = dados.Try(idx, Nothing),
                                 .Valor = c,
                                 .Percentagem = p})


        Next

        ' Overwrites any chart already stored under this key.
        dGraficos(GraphType.Mae_Sit_Emprego) = grafico
    End Sub

    ''' <summary>
    ''' Gráfico da idade da mãe
    ''' </summary>
    Private Sub Mae_Idade(titulo As String)

        ' Not circular, unlike the coded-attribute charts, since the categories here are ordered
        ' age ranges.
        Dim grafico As New GraficoETabela With {.Titulo = titulo}

        ' Mothers without a computed age are left out of every bucket, but the percentages below
        ' still divide by all students, so the bucket percentages can sum to less than 100.
        Dim alunosMaeComIdade = alunos.FindAll(Function(a) a.MaeIdadeCalculada.HasValue)
        ' `idades` is a deferred query, so it is re-evaluated by Any, Min, Max and each bucket
        ' count.
        Dim idades = From c In alunosMaeComIdade Select CType(c.MaeIdadeCalculada, Integer)

        Dim dIdades As Dictionary(Of Integer, Integer) 'chave = inicio(inclusive), Valor = fim(exclusive)
        ' With no ages, the method returns without storing a chart, so `dGraficos` keeps whatever
        ' it held for Mae_Idade.
        If Not idades.Any Then Return

        Dim inf As Integer = idades.Min
        ' Max plus one makes the last exclusive upper bound still include the oldest age.
        Dim sup As Integer = idades.Max + 1
        ' Ceiling makes ten steps always span the whole range; e.g. ages 25 to 43 give inf 25, sup
        ' 44 and step Ceiling(1.9) = 2.
        Dim [step] As Double = Math.Ceiling((sup - inf) / 10)
        ' The minimum width of 2 keeps narrow ranges from being split into one-year buckets; e.g.
        ' ages 30 to 33 give step 2 and buckets [30,32) and [32,34).
        If [step] < 2 Then [step] = 2
        dIdades = New Dictionary(Of Integer, Integer)

        Dim x As Integer = inf
        ' With ages 25 to 43, iterations 1 to 9 create [25,27) through [41,43), and iteration 10
        ' finds 45 > 44 and closes with [43,44).
        For i As Integer = 1 To 10
            Dim nx As Double = x + [step]
            If nx > sup Then
                ' When the previous bucket ended exactly at sup, this skips an empty [sup,sup)
                ' bucket. Continue rather than Exit means the remaining iterations also land here
                ' and do nothing.
                If sup = x Then Continue For
                ' The final bucket is clipped to sup instead of extending past the oldest age.
                dIdades(x) = sup
                Exit For
            End If

            ' `step` is integral because of Ceiling, so storing the Double `nx` as an Integer
            ' value loses nothing.
            dIdades(x) = nx
            x = x + [step]
        Next


        For Each i In dIdades
            ' Lower bound inclusive and upper exclusive, so each age falls in exactly one bucket.
            Dim cc = idades.Count(Function(f) f >= i.Key AndAlso f < i.Value)
            ' The label uses half-open notation, e.g. "[25, 27[".
            Dim k As String = "[" & i.Key & ", " & i.Value & "["
            Dim pa As Double = Math.Round(cc * 100 / alunos.Count, 1)
            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With
                                 {
                                     .Designacao = k,
                                     .Valor = cc,
                                     .Percentagem = pa
                                 })

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With
                {
                    .FieldName = k,
                    .SerieName = k,
                    .Value = cc
                })
        Next

        ' Overwrites any chart already stored under this key.
        dGraficos(GraphType.Mae_Idade) = grafico

    End Sub
#End Region

#Region "Encarregado de educação"

    Private Sub EE_Parentesco(titulo As String)

        ' Not circular, unlike the other guardian charts.
        Dim grafico As New GraficoETabela With {.Titulo = titulo}

        Dim d = (From c In alunos Select c.f_ParentescoEE).Distinct
        ' This lookup is keyed by Id rather than a Pk_ column.
        Dim dados = New Parentesco_MisiCollection() _
          .Where(Parentesco_Misi.Columns.Id, SubSonic.Comparison.In, d) _
          .Load() _
          .ToDictionary(Function(k) k.Id, Function(v) v.Designacao)


        For Each o In alunos.GroupBy(Function(a) a.f_ParentescoEE)
            ' The label is looked up once per group and reused for the chart point and the table
            ' row.
            Dim ns = dados.Try(o.Key, Nothing)
            Dim c = o.Count
            Dim p As Double = Math.Round(c * 100 / alunos.Count, 1)

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                                .FieldName = ns,
                                                .SerieName = ns,
                                                .Value = c})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = ns,
                                 .Valor = c,
                                 .Percentagem = p})


        Next

        ' Overwrites any chart already stored under this key.
        dGraficos(GraphType.EE_Parentesco) = grafico
    End Sub


    Private Sub EE_Nacionalidade(titulo As String)

        Dim grafico As New GraficoETabela With {.Circular = True,
                                                          .Titulo = titulo}

        ' Same pattern as the mother's nationality chart, using the guardian's code.
        Dim d = (From c In alunos Select c.f_NacionalidadeEE).Distinct
        Dim dados = New Nacionalidade_MisiCollection() _
             .Where(Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, d) _
             .Load() _
             .ToDictionary(Function(k) k.Pk_NacionalidadeMISI, Function(v) v.Designacao)

        For Each o In alunos.GroupBy(Function(a) a.f_NacionalidadeEE)
            Dim idx As Integer = o.Key
            Dim c = o.Count
            Dim p As Double = Math.Round(c * 100 / alunos.Count, 1)

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                                .FieldName = dados.Try(idx, Nothing),
                                                .SerieName = dados.Try(idx, Nothing),
                                                .Value = c})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = dados.Try(idx, Nothing),
                                 .Valor = c,
                                 .Percentagem = p})


        Next

        ' Overwrites any chart already stored under this key.
        dGraficos(GraphType.EE_Nacionalidade) = grafico
    End Sub

    Private Sub EE_Form_Academica(titulo As String)

        Dim grafico As New GraficoETabela With {.Circular = True,
                                                          .Titulo = titulo}

        ' Same pattern as Mae_Form_Academica, using the guardian's code.
        Dim d = (From c In alunos Select c.f_FormacaoAcademicaEE).Distinct
        Dim dados = New FormacaoAcademica_MisiCollection() _
         .Where(FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, d) _
         .Load() _
         .ToDictionary(Function(k) k.Pk_FormacaoAcademicaMISI, Function(v) v.Designacao)


        For Each o In alunos.GroupBy(Function(a) a.f_FormacaoAcademicaEE)
            Dim idx As Integer = o.Key
            Dim c = o.Count
            Dim p As Double = Math.Round(c * 100 / alunos.Count, 1)

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                                .FieldName = dados.Try(idx, Nothing),
                                                .SerieName = dados.Try(idx, Nothing),
                                                .Value = c})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = dados.Try(idx, Nothing),
                                 .Valor = c,
                                 .Percentagem = p})


        Next

        ' Overwrites any chart already stored under this key.
        dGraficos(GraphType.EE_Form_Academica) = grafico
    End Sub

    Private Sub EE_Sit_Emprego(titulo As String)

        Dim grafico As New GraficoETabela With {.Circular = True,
                                                          .Titulo = titulo}

        ' Same pattern as Mae_Sit_Emprego, using the guardian's code.
        Dim d = (From c In alunos Select c.f_SituacaoEmpregoEE).Distinct
        Dim dados = New SituacaoEmprego_MisiCollection() _
                   .Where(SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, d) _
                   .Load() _
                   .ToDictionary(Function(k) k.Pk_SituacaoEmpregoMISI, Function(v) v.Designacao)

        For Each o In alunos.GroupBy(Function(a) a.f_SituacaoEmpregoEE)
            Dim idx As Integer = o.Key
            Dim c = o.Count
            Dim p As Double = Math.Round(c * 100 / alunos.Count, 1)

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                                .FieldName = dados.Try(idx, Nothing),
                                                .SerieName = dados.Try(idx, Nothing),
                                                .Value = c})

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = dados.Try(idx, Nothing),
                                 .Valor = c,
                                 .Percentagem = p})


        Next

        ' Overwrites any chart already stored under this key.
        dGraficos(GraphType.EE_Sit_Emprego) = grafico
    End Sub
#End Region


End Class
