' Builds the chart-and-table datasets for the student and parent characterization report. Each
' method fills a new GraficoETabela with a title, chart points in DSGrafico and table rows in
' DSTabela, then stores it in the shared dGraficos dictionary under its GraphType key. All counts
' come from the shared alunos collection. Most percentages are rounded to one decimal and are
' taken over the whole of alunos. The parent nationality, qualification and employment charts
' first look up display names in the database for the codes present, then make one slice per
' distinct code.
Imports InovarMais.Reporting
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.DAL
Imports InovarMais.Core
Imports InovarMais.Reporting.Graphics.MapperGraficosCaracterizacao
Imports InovarMais.Reporting.Relatorios.Misi.Graficos.Caracterizacao

Partial Public Class GraficosCaracterizacaoService

    Private Sub Aluno_NEE(ByVal titulo As String)


        Dim gt As New GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo

        Dim grupoAlunos = alunos.GroupBy(Function(a) a.AlunoComNEE)

        Dim aluSim = grupoAlunos.FirstOrDefault(Function(g) g.Key = True)
        Dim aluNao = grupoAlunos.FirstOrDefault(Function(g) g.Key = False)
        Dim sim As Integer = If(aluSim Is Nothing, 0, aluSim.Count)
        Dim nao As Integer = If(aluNao Is Nothing, 0, aluNao.Count)
        ' Because / is floating-point division, 4 of 30 students gives 13.333 and rounds to 13.3.
        ' An empty alunos gives NaN rather than an exception.
        Dim simP As Double = Math.Round(sim * 100 / alunos.Count, 1)
        Dim naoP As Double = Math.Round(nao * 100 / alunos.Count, 1)

        'grafico

        gt.DSGrafico.Add(New GraficoETabela.ItemGrafico With
            {.FieldName = "Sim", .SerieName = "Sim", .Value = sim})

        gt.DSGrafico.Add(New GraficoETabela.ItemGrafico With
                         {.FieldName = "Não", .SerieName = "Não", .Value = nao})

        'tabela
        gt.DSTabela.Add(New GraficoETabela.ItemTabela With
                        {.Designacao = "Sim", .Valor = sim, .Percentagem = simP})

        gt.DSTabela.Add(New GraficoETabela.ItemTabela With
                 {.Designacao = "Nao", .Valor = nao, .Percentagem = naoP})


        ' Assigning by key replaces any earlier chart of the same type, so a repeated call keeps
        ' only the last result.
        dGraficos(GraphType.Aluno_NEE) = gt
    End Sub

    ''' <summary>
    ''' The chart and the table measure different things. The chart splits the class by PLNM
    ''' enrolment, while the table counts the answers passed in lRespostas.
    ''' </summary>
    Private Sub Aluno_PLNM(ByVal lRespostas As List(Of String), ByVal titulo As String)


        Dim alunosMatriculadosPLNM = GetAlunosMatriculadosAPLNM()
        Dim gt As New GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo
        'grafico
        Dim totalPLNM = alunosMatriculadosPLNM.Count

        gt.DSGrafico.Add(New GraficoETabela.ItemGrafico With
        {.SerieName = "Matriculado PLNM", .FieldName = "Matriculado PLNM",
        .Value = totalPLNM})

        ' The second slice is every student in alunos not counted in the enrolled collection, so
        ' both slices add up to alunos.Count.
        Dim nMatriculadosPLNM As Integer = alunos.Count - alunosMatriculadosPLNM.Count


        gt.DSGrafico.Add(New GraficoETabela.ItemGrafico With
        {.SerieName = "Não matriculado PLNM", .FieldName = "Não matriculado PLNM",
        .Value = nMatriculadosPLNM})

        'grafico, tabela
        Dim sim As Integer = lRespostas.Where(Function(resp) resp = 1).Count()
        Dim nao As Integer = lRespostas.Where(Function(resp) resp = 2).Count()
        ' Only answers equal to 1 (Sim) or 2 (Não) are counted, and the shares are of those
        ' answers, not of the class; with no such answer both are 0.
        Dim simP As Double = Math.Round(sim * 100 / Math.Max(sim + nao, 1), 1)
        Dim naoP As Double = Math.Round(nao * 100 / Math.Max(sim + nao, 1), 1)


        'tabela
        gt.DSTabela.Add(New GraficoETabela.ItemTabela With
        {.Designacao = "Sim", .Valor = sim, .Percentagem = simP})

        gt.DSTabela.Add(New GraficoETabela.ItemTabela With
        {.Designacao = "Não", .Valor = nao, .Percentagem = naoP})


        dGraficos(GraphType.Aluno_PLNM) = gt
    End Sub


    ''' <summary>
    ''' The table and the chart both count the students with a computer at home, stored under key
    ''' "11".
    ''' </summary>
    Private Sub Aluno_Tens_computador_em_casa(ByVal titulo As String)

        Dim gt As New GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo

        'grafico, tabela
        Dim alunosComp = alunos.GroupBy(Function(a) a.TemComputador)

        Dim aluCompSim = alunosComp.FirstOrDefault(Function(g) g.Key = True)
        Dim aluCompNao = alunosComp.FirstOrDefault(Function(g) g.Key = False)



        'computador
        Dim nSim As Integer = If(aluCompSim Is Nothing, 0, aluCompSim.Count)
        Dim nNao As Integer = If(aluCompNao Is Nothing, 0, aluCompNao.Count)
        Dim nSimP As Double = Math.Round(nSim * 100 / alunos.Count, 1)
        Dim nNaoP As Double = Math.Round(nNao * 100 / alunos.Count, 1)
        'tabela
        gt.DSTabela.Add(New GraficoETabela.ItemTabela With
                        {.Designacao = "Sim", .Valor = nSim, .Percentagem = nSimP})

        gt.DSTabela.Add(New GraficoETabela.ItemTabela With
                        {.Designacao = "Nao", .Valor = nNao, .Percentagem = nNaoP})

        'Grafico
        gt.DSGrafico.Add(New GraficoETabela.ItemGrafico With
                        {.FieldName = "Sim", .SerieName = "Sim", .Value = nSim})

        gt.DSGrafico.Add(New GraficoETabela.ItemGrafico With
                        {.FieldName = "Não", .SerieName = "Não", .Value = nNao})

        ' The result is stored under its own key, so it does not replace the other student charts.
        dGraficos(GraphType.Aluno_Tens_computador_em_casa) = gt

    End Sub

    Private Sub Pai_Nacionalidade(ByVal titulo As String)
        Dim gt As New GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo
        ' Taking the distinct codes lets the IN query fetch each designation only once.
        Dim ids = alunos.Select(Function(x) x.ID_Nacionalidade_Pai).Distinct()
        ' Builds a map from the code's primary key to its designation, so each group below can be
        ' labelled without another query.
        Dim nac As Dictionary(Of Integer, String) = (New InovarDal.DALMISI.Nacionalidade_MisiCollection).Where(InovarDal.DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, ids).Load.ToDictionary(Of Integer, String)(Function(x) x.Pk_NacionalidadeMISI, Function(x) x.Designacao)
        ' Makes one slice and one table row per distinct father's nationality code, in the order
        ' GroupBy first meets each code.
        For Each grupo In alunos.GroupBy(Function(x) x.ID_Nacionalidade_Pai)
            Dim id = grupo.Key
            Dim total As Integer = grupo.Count
            Dim percent As Double = Math.Round(total * 100 / alunos.Count, 1)
            ' The same nac.Try(id) label serves as chart field, series and table designation,
            ' which keeps chart and table rows aligned.
            gt.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = nac.Try(id), .SerieName = nac.Try(id), .Value = total})
            gt.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = nac.Try(id), .Valor = total, .Percentagem = percent})
        Next
        dGraficos(GraphType.Pai_Nacionalidade) = gt

    End Sub


    Private Sub Pai_Form_Academica(ByVal titulo As String)
        Dim gt As New GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo
        Dim ids = alunos.Select(Function(x) x.Codigo_Nivel_Pai).Distinct()
        ' Same lookup as for nationality, but against the academic qualification table keyed by
        ' the father's level code.
        Dim nac As Dictionary(Of Integer, String) = (New InovarDal.DALMISI.FormacaoAcademica_MisiCollection).Where(InovarDal.DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, ids).Load.ToDictionary(Of Integer, String)(Function(x) x.Pk_FormacaoAcademicaMISI, Function(x) x.Designacao)
        For Each grupo In alunos.GroupBy(Function(x) x.Codigo_Nivel_Pai)
            Dim id = grupo.Key
            Dim total As Integer = grupo.Count
            Dim percent As Double = Math.Round(total * 100 / alunos.Count, 1)
            gt.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = nac.Try(id), .SerieName = nac.Try(id), .Value = total})
            gt.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = nac.Try(id), .Valor = total, .Percentagem = percent})
        Next
        dGraficos(GraphType.Pai_Form_Academica) = gt

    End Sub

    Private Sub Pai_Sit_Emprego(ByVal titulo As String)
        Dim gt As New GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo
        Dim ids = alunos.Select(Function(x) x.ID_SituacaoEmp_Pai).Distinct()
        ' Same lookup again, this time against the employment situation table for the father's
        ' code.
        Dim nac As Dictionary(Of Integer, String) = (New InovarDal.DALMISI.SituacaoEmprego_MisiCollection).Where(InovarDal.DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, ids).Load.ToDictionary(Of Integer, String)(Function(x) x.Pk_SituacaoEmpregoMISI, Function(x) x.Designacao)
        For Each grupo In alunos.GroupBy(Function(x) x.ID_SituacaoEmp_Pai)
            Dim id = grupo.Key
            Dim total As Integer = grupo.Count
            Dim percent As Double = Math.Round(total * 100 / alunos.Count, 1)
            gt.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = nac.Try(id), .SerieName = nac.Try(id), .Value = total})
            gt.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = nac.Try(id), .Valor = total, .Percentagem = percent})
        Next
        dGraficos(GraphType.Pai_Sit_Emprego) = gt

    End Sub

    ''' <summary>
    ''' Circular is left unset here, unlike the other charts, because the data are ordered age
    ''' bands.
    ''' </summary>
    Private Sub Pai_Idade(ByVal titulo As String)
        Dim gt As New GraficoETabela
        gt.Titulo = titulo

        'obter grupos de idade

        Dim candidatos = alunos.FindAll(Function(a) a.DataNascimento_Pai <> Date.MinValue)

        ' Fathers whose birth date is Date.MinValue are left out of the bands.
        Dim anos = candidatos.Select(Function(x) x.DataNascimento_Pai.Year)

        ' With no dated fathers the method returns early, and no Pai_Idade entry is written to
        ' dGraficos.
        If Not anos.Any() Then Return
        Dim menor = anos.Min()
        Dim fim = anos.Max() + 1
        ' The span is split into at most ten bands, each at least two years wide. For birth years
        ' 1960 to 1985, fim is 1986 and 26/10 rounds up to 3.
        Dim inc As Double = Math.Ceiling((fim - menor) / 10)
        If inc < 2 Then inc = 2
        Dim grupos As New Dictionary(Of Integer, Integer)
        Dim c = menor

        ' Ten bands of width inc always reach fim, and the last band is cut short at fim. For 1960
        ' to 1985 with width 3, the keys run 1960, 1963 and so on to 1984, and the last band is
        ' [1984, 1986[. A single year such as 1970 gives the one band [1970, 1971[.
        For x = 1 To 10
            Dim val = c + inc
            If val > fim Then
                If fim = c Then
                    Exit For
                Else
                    grupos(c) = fim
                    Exit For
                End If
            End If
            grupos(c) = val
            c += inc
        Next x

        For Each grupo As KeyValuePair(Of Integer, Integer) In grupos
            ' Bands are half-open, matching the "[a, b[" label. Because fim is the latest year
            ' plus one, the latest year still falls in the last band.
            Dim total As Integer = candidatos.Where(Function(x) x.DataNascimento_Pai.Year >= grupo.Key AndAlso x.DataNascimento_Pai.Year < grupo.Value).Count()
            ' The denominator counts all students, including those with no father's birth date, so
            ' the bands can total less than 100%.
            Dim p = Math.Round(total * 100 / alunos.Count, 1)
            Dim nome = "[" & grupo.Key & ", " & grupo.Value & "["
            gt.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = nome, .Valor = total, .Percentagem = p})
            gt.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = nome, .SerieName = nome, .Value = total})

        Next
        dGraficos(GraphType.Pai_Idade) = gt
    End Sub

    ''' <summary>
    ''' Mirrors Pai_Nacionalidade using the mother's nationality code and stores the result under
    ''' Mae_Nacionalidade.
    ''' </summary>
    Private Sub Mae_Nacionalidade(ByVal titulo As String)
        Dim gt As New GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo
        Dim ids = alunos.Select(Function(x) x.ID_Nacionalidade_Mae).Distinct()
        Dim nac As Dictionary(Of Integer, String) = (New InovarDal.DALMISI.Nacionalidade_MisiCollection).Where(InovarDal.DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, ids).Load.ToDictionary(Of Integer, String)(Function(x) x.Pk_NacionalidadeMISI, Function(x) x.Designacao)
        For Each grupo In alunos.GroupBy(Function(x) x.ID_Nacionalidade_Mae)
            Dim id = grupo.Key
            Dim total As Integer = grupo.Count
            Dim percent As Double = Math.Round(total * 100 / alunos.Count, 1)
            gt.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = nac.Try(id), .SerieName = nac.Try(id), .Value = total})
            gt.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = nac.Try(id), .Valor = total, .Percentagem = percent})
        Next
        dGraficos(GraphType.Mae_Nacionalidade) = gt
    End Sub



End Class
